' Runs the extra-detail stage of device creation for nodes queued in colDevicesCreate, plus
' helpers that fetch association groups and node name and location for one queued entry by index.
' The main loop skips entries that are stopped, not listening, or already found outside a full
' sync. For the rest it confirms class data exists, logs the class lists, fills in manufacturer
' data, patches stored class lists for certain models, then reads version and Z-Wave Plus data.
' Helpers take the list index and store the entry back, so callers re-read it afterwards and
' re-check StopCreate and NotListening. Res carries the user abort flag and the progress
' timestamp.
Imports System.Threading
Imports System.Xml.Serialization
Imports Scheduler
Imports HomeSeerAPI
Imports Zensys.ZWave
Imports Zensys.ZWave.ApplicationCommandClasses
Imports Zensys.ZWave.ApplicationCommandClasses.ZWavePlus

Partial Class clsZwave

    ''' <summary>Gets additional details for the devices in the create list</summary>
    ''' <param name="NoQueue">Normally this is an interview, so we do not need the queue</param>
    ''' <param name="SyncScanType"></param>
    ''' <param name="Res">In normal cases we want to report the progress to the screen</param>
    Friend Sub Devices_05_XDS_AdditionalDetails(NoQueue As Boolean, SyncScanType As ZW_ConstantsEnums.SyncType, ByRef Res As ControllerFunction)

        Dim i As Integer
        ' An absent or empty create list ends the stage at once, before anything is logged.
        If colDevicesCreate Is Nothing Then Exit Sub
        If colDevicesCreate.Count < 1 Then Exit Sub

        Dim CD As clsDevicesInfo = Nothing
        Const SubName As String = "Devices_05_AdditionalDetails"
        LogDebug(SubName, Nothing, "")

        ' The loop is index-based because the helpers below are called with i and write the entry
        ' back into the same slot. GoTo NextDevice moves on to the next entry, while Exit For ends
        ' the whole stage.
        For i = 0 To colDevicesCreate.Count - 1
            Try
                ' The read is wrapped so that an index error becomes Nothing and the entry is
                ' skipped instead of stopping the loop.
                CD = colDevicesCreate(i)
            Catch ex As Exception
                CD = Nothing
            End Try
            If CD Is Nothing Then GoTo NextDevice

            ' This check runs before the found/full-sync filter below. A sleeping node that was
            ' seen before and supports wake-up gets a wake-up sync queued, even though it is then
            ' skipped here.
            If CD.NotListening Then
                If CD.Found Then
                    If (CD.FoundDevice IsNot Nothing) Then
                        'Is fine to queue a nop coz over 500 that will remove the dead node flag
                        If CD.FoundDevice.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_WAKE_UP) Then
                            Devices_80_QueueWakeUpSync(CD.FoundDevice)
                        End If
                    End If
                End If
            End If

            'Because we only are running this for newly added/changed devices in SYNC and FULL sync

            If (CD.Found And SyncScanType <> ZW_ConstantsEnums.SyncType.Full) Then GoTo NextDevice
            ' Not-listening and stopped entries stop here. With the filter above, an already found
            ' node only reaches the detail steps during a full sync.
            If CD.NotListening Then GoTo NextDevice
            If CD.StopCreate Then GoTo NextDevice
            Try

                ' This abort check is repeated between steps. Once the user sets Res.Abort, the
                ' remaining entries are left unprocessed.
                If (Res IsNot Nothing AndAlso Res.Abort) Then
                    LogWarning("Get Node Details was aborted early by the user.", Res, "")
                    Exit For
                End If
                ' OperationTime marks the latest progress, and the association helper logs the
                ' minutes elapsed since it.
                If (Res IsNot Nothing AndAlso Not Res.Abort) Then Res.OperationTime = Date.Now()

                Dim UnSolicited_Assoc_Already As Boolean = False

                'Run if the class information is not in the network class

                Dim HaveClassInfo As Boolean = False
                ' Class information comes from the network object, not from the entry. With no
                ' network object, HaveClassInfo stays False.
                If MyNetwork() IsNot Nothing Then HaveClassInfo = MyNetwork().Classes_Present(CD.Node_ID)


                If HaveClassInfo = False Then

                    Try
                        CD = colDevicesCreate(i)
                    Catch ex As Exception
                        CD = Nothing
                    End Try
                    If CD Is Nothing Then GoTo NextDevice
                    If CD.StopCreate Then GoTo NextDevice

                    ' A node that IsListener reports as not listening is marked, given a queued
                    ' wake-up sync, stored back and skipped, because it cannot be interviewed now.
                    If IsListener(CD.Node_ID) = False Then
                        CD.NotListening = True
                    End If
                    If CD.NotListening Then
                        If CD.FoundDevice IsNot Nothing Then
                            Devices_80_QueueWakeUpSync(CD.FoundDevice)
                        End If
                        Try
                            ' A failure to store is ignored, since the entry is skipped either
                            ' way.
                            colDevicesCreate(i) = CD
                        Catch ex As Exception
                        End Try
                        GoTo NextDevice
                    End If
                    'Get the node information. 

                    If MyNetwork Is Nothing Then
                        HaveClassInfo = False
                    Else
                        ' Classes_Present is read again after the entry and listener checks, and
                        ' this result decides the block below.
                        HaveClassInfo = MyNetwork().Classes_Present(CD.Node_ID)
                    End If
                End If

                If HaveClassInfo = False Then
                    LogError("Cannot get additional details about node " & CD.Node_ID.ToString & " as there is no node information available.", Res, "")
                    ' StopCreate makes the later checks in this loop and the association helper
                    ' pass over this node.
                    CD.StopCreate = True
                    colDevicesCreate(i) = CD
                    GoTo NextDevice
                End If

                ' The class lists are formatted for the log only: the COMMAND_CLASS_ prefix is
                ' dropped and names are joined with commas. For example, COMMAND_CLASS_BASIC and
                ' COMMAND_CLASS_VERSION give "BASIC, VERSION".
                Dim ClassList As String = ""
                If (MyNetwork() IsNot Nothing) Then

                    Dim Types() As Zensys.ZWave.CommandClasses.Types = MyNetwork().Classes_Supported(CD.Node_ID)
                    If Not Types Is Nothing Then
                        If Types.Length > 0 Then
                            ClassList = ""
                            For n As Integer = 0 To Types.Length - 1
                                ' A blank ClassList marks the first name, which is assigned rather
                                ' than appended after a separator.
                                If ClassList.Trim() = "" Then
                                    ClassList = Types(n).ToString.Replace("COMMAND_CLASS_", "")
                                Else
                                    ClassList &= ", " & Types(n).ToString.Replace("COMMAND_CLASS_", "")
                                End If
                            Next n
                        End If
                    End If

                    If MyNetwork().Classes_Supported_Secure(CD.Node_ID) IsNot Nothing Then
                        If MyNetwork().Classes_Supported_Secure(CD.Node_ID).Length > 0 Then
                            ' Each block resets ClassList so that its log line holds only that
                            ' category. The supported list built above is replaced here whenever
                            ' secure classes exist.
                            ClassList = ""
                            For n As Integer = 0 To MyNetwork().Classes_Supported_Secure(CD.Node_ID).Length - 1
                                If ClassList.Trim() = "" Then
                                    ClassList = MyNetwork().Classes_Supported_Secure(CD.Node_ID)(n).ToString().Replace("COMMAND_CLASS_", "")
                                Else
                                    ClassList &= ", " & MyNetwork().Classes_Supported_Secure(CD.Node_ID)(n).ToString().Replace("COMMAND_CLASS_", "")
                                End If
                            Next n
                            LogInfo("Node: " & CD.Node_ID.ToString & " Supports Secure Class(es): " & ClassList, Res, "")
                        End If
                    End If

                    ' The same formatting is applied to the classes the node controls, logged only
                    ' when that list is non-empty.
                    If MyNetwork().Classes_Controlled(CD.Node_ID) IsNot Nothing Then
                        If MyNetwork().Classes_Controlled(CD.Node_ID).Length > 0 Then
                            ClassList = ""
                            For n As Integer = 0 To MyNetwork().Classes_Controlled(CD.Node_ID).Length - 1
                                If ClassList.Trim() = "" Then
                                    ClassList = MyNetwork().Classes_Controlled(CD.Node_ID)(n).ToString().Replace("COMMAND_CLASS_", "")
                                Else
                                    ClassList &= ", " & MyNetwork().Classes_Controlled(CD.Node_ID)(n).ToString().Replace("COMMAND_CLASS_", "")
                                End If
                            Next n
                            LogInfo("Node: " & CD.Node_ID.ToString & " Controls Class(es): " & ClassList, Res, "")
                        End If
                    End If

                    If MyNetwork().Classes_Controlled_Secure(CD.Node_ID) IsNot Nothing Then
                        If MyNetwork().Classes_Controlled_Secure(CD.Node_ID).Length > 0 Then
                            ClassList = ""
                            For n As Integer = 0 To MyNetwork().Classes_Controlled_Secure(CD.Node_ID).Length - 1
                                If ClassList.Trim() = "" Then
                                    ClassList = MyNetwork().Classes_Controlled_Secure(CD.Node_ID)(n).ToString().Replace("COMMAND_CLASS_", "")
                                Else
                                    ClassList &= ", " & MyNetwork().Classes_Controlled_Secure(CD.Node_ID)(n).ToString().Replace("COMMAND_CLASS_", "")
                                End If
                            Next n
                            LogInfo("Node: " & CD.Node_ID.ToString & " Controls Secure Class(es): " & ClassList, Res, "")
                        End If
                    End If

                    'using MyNetwork() command class information here since CD may not be updated yet!

                End If

                'Check to see the node information request succeeded

                If CD.ZWRoot.BasicType = 1 And CD.ZWRoot.GenericType = 1 Then
                    ' When the root basic and generic types are both 1, which the log text calls a
                    ' generic controller, missing class data marks the node not listening, stores
                    ' it and skips it.
                    If HaveClassInfo = False Then
                        LogDebug("Node " & CD.Node_ID.ToString & " did not respond to NODE_INFO request and it is a Generic Controller - ending LoadNodeDetails.", Nothing, "")
                        LogInfo("Node " & CD.Node_ID.ToString & " is a Generic Controller and is not listening - details cannot be loaded for this node.", Res, "")
                        CD.NotListening = True
                        colDevicesCreate(i) = CD
                        GoTo NextDevice
                    End If
                End If
                Try
                    ' Re-reading here makes sure flags set on the stored entry are honoured before
                    ' the manufacturer query.
                    CD = colDevicesCreate(i)
                Catch ex As Exception
                    CD = Nothing
                End Try
                If CD Is Nothing Then GoTo NextDevice
                If CD.NotListening Then GoTo NextDevice
                If CD.StopCreate Then GoTo NextDevice


                If CD.CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_MANUFACTURER_SPECIFIC) Then

                    ' A manufacturer ID below 1 is treated as not yet known. The manufacturer
                    ' helper is then run for this index, and the entry is re-read for its result
                    ' and flags.
                    If CD.Manufacturer_ID < 1 Then
                        Devices_03_XDS_Manufacturer_Util(i, NoQueue, SyncScanType, Res)

                        Try
                            CD = colDevicesCreate(i)
                        Catch ex As Exception
                            CD = Nothing
                        End Try
                        If CD Is Nothing Then GoTo NextDevice
                        If CD.StopCreate Then GoTo NextDevice
                        If CD.NotListening Then GoTo NextDevice

                    End If

                    If CD.Manufacturer_ID < 1 Then
                        LogDebug("Node " & CD.Node_ID.ToString & " supports the MANUFACTURER_SPECIFIC command class but manufacturer information was not obtained.  Cannot continue with this node.", Nothing, "")
                        ' The debug line is always written, but the warning reaches Res only for
                        ' listening nodes. The entry is stored back and the later steps still run.
                        If IsListener(CD.Node_ID) Then
                            LogWarning("Node " & CD.Node_ID.ToString & " supports the MANUFACTURER_SPECIFIC command class but manufacturer information was not obtained.  Cannot continue with this node.", Res, "")
                        End If
                        colDevicesCreate(i) = CD
                    End If

                End If

                If (Res IsNot Nothing AndAlso Res.Abort) Then
                    LogWarning("Get Node Details was aborted early by the user.", Res, "")
                    Exit For
                End If
                If (Res IsNot Nothing AndAlso Not Res.Abort) Then Res.OperationTime = Date.Now()


                'Have Manufaturare information, time to do model specific fixes..

                'Work around the HUBZ91 not returning the advanced classes.
                Try

                    ' This model-specific patch is matched by manufacturer, product type and
                    ' product ID. If the network's supported list lacks SWITCH_MULTILEVEL, the
                    ' list is copied to bytes, the class appended, the array replaced and the
                    ' network saved, so a node listing three classes then lists four. Existing
                    ' support skips the patch, so repeated runs add nothing twice. Any exception
                    ' here is swallowed.
                    If CD.Manufacturer_ID = 271 And CD.Manufacturer_Prod_Type = 769 And CD.Manufacturer_Prod_ID = 4097 Then
                        If (MyNetwork() IsNot Nothing) Then
                            If MyNetwork.NodeSupportsClass(CD.Node_ID, Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SWITCH_MULTILEVEL) Then
                            Else
                                If MyNetwork.Classes_Supported(CD.Node_ID) IsNot Nothing Then
                                    Dim lst As Generic.List(Of Byte) = New Generic.List(Of Byte)
                                    For x As Integer = 0 To MyNetwork.Classes_Supported(CD.Node_ID).Length - 1
                                        lst.Add(CType(MyNetwork.Classes_Supported(CD.Node_ID)(x), Byte))
                                    Next
                                    lst.Add(Convert.ToByte(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SWITCH_MULTILEVEL)) 'Add missing class.
                                    MyNetwork.Classes_Supported(CD.Node_ID) = lst.ToArray()
                                    DoDBConfigItem(DBDoWhat.SaveZWNetwork, MyNetwork, 0)
                                End If
                            End If
                        End If
                    End If
                Catch ex As Exception

                End Try
                'Cooper add COMMAND_CLASS_SWITCH_ALL when it is not there. (MONSW)
                Try
                    ' This applies the same append-and-save patch for SWITCH_ALL. It covers
                    ' remote-switch generic types from the two listed manufacturer IDs when
                    ' neither the entry nor the network reports the class. Failures here are only
                    ' debug-logged.
                    If CD.Manufacturer_ID = 26 Or CD.Manufacturer_ID = 121 Then
                        If Not CD.ZWRoot Is Nothing AndAlso CD.ZWRoot.GenericType = Zensys.ZWave.GenericDevices.Types.SWITCH_REMOTE Then
                            If Not CD.CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SWITCH_ALL) Then 'And the class is not there
                                If (MyNetwork() IsNot Nothing) Then
                                    If MyNetwork.NodeSupportsClass(CD.Node_ID, Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SWITCH_ALL) Then
                                    Else
                                        If MyNetwork.Classes_Supported(CD.Node_ID) IsNot Nothing Then
                                            Dim lst As Generic.List(Of Byte) = New Generic.List(Of Byte)
                                            For x As Integer = 0 To MyNetwork.Classes_Supported(CD.Node_ID).Length - 1
                                                lst.Add(CType(MyNetwork.Classes_Supported(CD.Node_ID)(x), Byte))
                                            Next
                                            lst.Add(Convert.ToByte(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SWITCH_ALL)) 'Add missing class.
                                            MyNetwork.Classes_Supported(CD.Node_ID) = lst.ToArray()
                                            DoDBConfigItem(DBDoWhat.SaveZWNetwork, MyNetwork, 0)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Catch ex As Exception
                    LogDebug("Exception making the Cooper (ALL) change: " & ex.Message, Nothing, "")
                End Try


                ' For manufacturer ID 29, DoWait(250) runs before the version query. An entry with
                ' no Z-Wave version yet is seeded from the previously found device's root before
                ' the version helper runs.
                If CD.CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_VERSION) Then

                    If CD.Manufacturer_ID = 29 Then
                        DoWait(250)
                    End If
                    If CD.Node_Version_Info._ZWave = 0 Then
                        If CD.FoundDevice IsNot Nothing Then
                            CD.Node_Version_Info.CopyFrom(CD.FoundDevice.ZWRoot.Node_Version_Info)
                        End If
                    End If
                    ' A False result only logs a warning, and the node continues to the later
                    ' steps.
                    If Devices_05_XDS_AdditionalDetails_Util_Version(i, Res, SyncScanType, NoQueue) = False Then
                        LogWarning("Node " & CD.Node_ID.ToString & " supports version information but version information could not be retrieved.", Res, "")
                    End If

                    Try
                        ' The version helper stores its result in the slot, so the entry is
                        ' re-read before logging.
                        CD = colDevicesCreate(i)
                    Catch ex As Exception
                        CD = Nothing
                    End Try
                    If CD Is Nothing Then GoTo NextDevice
                    If CD.StopCreate Then GoTo NextDevice
                    If CD.NotListening Then GoTo NextDevice

                    ' The version is logged only when the stored Z-Wave version is non-zero after
                    ' the helper.
                    If Not CD.Node_Version_Info._ZWave = 0 Then
                        LogInfo("Node " & CD.Node_ID.ToString & " is Z-Wave version: " & CD.Node_Version_Info.ToVersionString(), Res, "")
                    End If
                End If



                If (Res IsNot Nothing AndAlso Res.Abort) Then
                    LogWarning("Get Node Details was aborted early by the user.", Res, "")
                    Exit For
                End If
                If (Res IsNot Nothing AndAlso Not Res.Abort) Then Res.OperationTime = Date.Now()


                'Check for SP103 Group timer meter.
                If IsEverSpringSP103(CD) Then
                    ' For the model matched above, NOTIFICATION_V4 is added with the same copy,
                    ' append and replace steps, and the network is saved, but only when the class
                    ' is not already supported.
                    If MyNetwork() IsNot Nothing AndAlso MyNetwork.NodeSupportsClass(CD.Node_ID, Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_NOTIFICATION_V4) = False Then
                        If MyNetwork.Classes_Supported(CD.Node_ID) IsNot Nothing Then
                            Dim lst As List(Of Byte) = New List(Of Byte)
                            For x As Integer = 0 To MyNetwork.Classes_Supported(CD.Node_ID).Length - 1
                                lst.Add(MyNetwork.Classes_Supported(CD.Node_ID)(x))
                            Next
                            lst.Add(Convert.ToByte(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_NOTIFICATION_V4)) 'Add missing class.
                            MyNetwork.Classes_Supported(CD.Node_ID) = lst.ToArray
                            DoDBConfigItem(DBDoWhat.SaveZWNetwork, MyNetwork, 0)
                        End If


                    End If
                End If

                If (Res IsNot Nothing AndAlso Res.Abort) Then
                    LogWarning("Get Node Details was aborted early by the user.", Res, "")
                    Exit For
                End If
                If (Res IsNot Nothing AndAlso Not Res.Abort) Then Res.OperationTime = Date.Now()

                ' Z-Wave Plus info is requested only when the entry lists ZWAVEPLUS_INFO. A
                ' failure is logged but does not skip the node.
                If CD.CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_ZWAVEPLUS_INFO) Then
                    LogInfo("Node " & CD.Node_ID.ToString & " is a Z-Wave Plus node.  Retrieving ZWPlus Info...", Res, "")

                    If Not Devices_05_XDS_AdditionalDetails_Util_ZWavePlus(i, Res, SyncScanType, NoQueue) Then _
                            LogWarning("Node " & CD.Node_ID.ToString & " supports Z-Wave Plus but Z-Wave Plus Information could not be retrieved.", Res, "")

                    If (Res IsNot Nothing AndAlso Res.Abort) Then
                        LogWarning("Get Node Details was aborted early by the user.", Res, "")
                        Exit For
                    End If
                    If (Res IsNot Nothing AndAlso Not Res.Abort) Then Res.OperationTime = Date.Now()

                End If


                Try
                    ' This final re-read makes sure the entry written back below includes whatever
                    ' the Z-Wave Plus helper stored.
                    CD = colDevicesCreate(i)
                Catch ex As Exception
                    CD = Nothing
                End Try
                If CD Is Nothing Then GoTo NextDevice
                If CD.StopCreate Then GoTo NextDevice
                If CD.NotListening Then GoTo NextDevice


                If (Res IsNot Nothing AndAlso Res.Abort) Then
                    LogWarning("Get Node Details was aborted early by the user.", Res, "")
                    Exit For
                End If
                If (Res IsNot Nothing AndAlso Not Res.Abort) Then Res.OperationTime = Date.Now()
                ' Writing the entry back to its slot is the last step for this node.
                colDevicesCreate(i) = CD

            Catch ex As Exception
                ' Any unexpected exception ends the whole stage, not just this node.
                LogError("Exception getting additional details (" & Erl.ToString & ") for node " & CD.Node_ID.ToString & ": " & ex.Message, Res, "")
                Exit For
            End Try

' Every skip jumps to this label, so the loop proceeds to the next index.
NextDevice:
        Next i


    End Sub
    ''' <summary>
    ''' Reads association group data for the entry at CDIndex. It returns True when the work
    ''' finished or was not needed, including when the node supports neither association class. It
    ''' returns False for a missing entry, a node that is not listening, a stopped entry, a failed
    ''' full association read, or an exception. Priority is passed only to the group-count query.
    ''' </summary>
    Friend Function Devices_05_XDS_AdditionalDetails_Util_Association(CDIndex As Integer, SyncScanType As ZW_ConstantsEnums.SyncType, ByRef Res As ControllerFunction, Optional Priority As Boolean = False) As Boolean
        Dim CD As clsDevicesInfo = Nothing
        Const SubName As String = "Devices_05_AdditionalDetails_Util_Association"
        LogDebug(SubName, Nothing, "")
        Try


            Try
                ' A failed read becomes Nothing, and the function returns False.
                CD = colDevicesCreate(CDIndex)
            Catch ex As Exception
                CD = Nothing
            End Try
            If CD Is Nothing Then Return False

            If CD.NotListening Then Return False
            If CD.StopCreate Then Return False

            Dim NI As ZWaveAPI = Nothing
            LogDebug("Devices_05_AdditionalDetails_Util_Association ------  Checking Node " & CD.Node_ID.ToString(), Nothing, "")
            If Res IsNot Nothing Then
                ' This logs the minutes since Res.OperationTime, which the main loop refreshes
                ' after each step.
                LogDebug("-------> Running For " & Date.Now.Subtract(Res.OperationTime).TotalMinutes.ToString() & " minutes.", Nothing, "")
            End If
            Dim GetAllAssociations As Boolean = False

            ' A full fetch is wanted on a full sync, when group limits were never obtained, or
            ' when no association data or no reported groups exist yet.
            If CD.CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_ASSOCIATION) Or CD.CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_MULTI_CHANNEL_ASSOCIATION) Then

                If SyncScanType = ZW_ConstantsEnums.SyncType.Full Then GetAllAssociations = True
                If CD.Got_Assoc_Group_Limits = False Then GetAllAssociations = True


                If CD.Associations Is Nothing Then
                    GetAllAssociations = True
                Else
                    If CD.Associations.Num_Ass_Groups_Reported < 1 Then GetAllAssociations = True
                End If


                If GetAllAssociations = True Then

                    ' The node interface comes from the device manager, looked up by node ID and
                    ' the network home ID. Its group-count reply is stored on the entry.
                    NI = DM.GetNodeIF(CD.Node_ID, MyNetwork().HomeID)
                    CD.Associations.Num_Ass_Groups_Reported = NI.App.XDS_Get_Assoc_Groups_Count(CD, Priority)


                    ' The decision is recomputed after the count: a full sync, or groups reported
                    ' but none added yet. For example, outside a full sync, 3 groups reported with
                    ' 0 added triggers the full read, while 3 reported with 2 added skips it.
                    GetAllAssociations = False
                    If SyncScanType = ZW_ConstantsEnums.SyncType.Full Then GetAllAssociations = True

                    If CD.Associations Is Nothing Then
                        GetAllAssociations = True
                    ElseIf CD.Associations.Num_Ass_Groups_Reported > 0 And CD.Associations.Num_Ass_Groups_Added < 1 Then
                        GetAllAssociations = True
                    End If

                    If GetAllAssociations = True Then
                        ' The full read works on the list slot by index. A False result returns at
                        ' once, without storing the local copy.
                        If NI.App.XDS_Get_All_Associations(CDIndex, True) = False Then
                            'This should push it out as all were not retieved
                            LogDebug("Devices_05_AdditionalDetails_Util_Association ------  Returning FALSE(1) for " & CD.Node_ID.ToString(), Nothing, "")
                            Return False

                        End If

                        ' An empty group list string gives the short success message; otherwise
                        ' the groups are appended to the message.
                        Dim t As String = CD.Associations.AssGroupListString()
                        If t Is Nothing Then t = ""
                        If String.IsNullOrEmpty(t.Trim()) Then
                            LogInfo("All associations for node " & CD.Node_ID.ToString() & " have been retrieved successfully.", Res, "")
                        Else
                            LogInfo("All associations for node " & CD.Node_ID.ToString() & " have been retrieved successfully, it supports associations on these groups: " & CD.Associations.AssGroupListString() & ".", Res, "")
                        End If

                    End If
                End If
                Try
                    ' A failure to store is ignored, and the function still returns True.
                    colDevicesCreate(CDIndex) = CD
                Catch ex As Exception
                End Try
            End If

            If CD.CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_ASSOCIATION_GRP_INFO) Then
            End If
            LogDebug("Devices_05_AdditionalDetails_Util_Association ------  Returning True For " & CD.Node_ID.ToString(), Nothing, "")

            Return True
        Catch ex As Exception
            LogError("Exception (" & Erl.ToString & ") getting association information For node " & CD.Node_ID.ToString & ": " & ex.Message, Res, "")
            LogDebug("Devices_05_AdditionalDetails_Util_Association ------  Returning FALSE (Exception) for " & CD.Node_ID.ToString(), Nothing, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fetches the node name and location for the entry at CDIndex when it supports NODE_NAMING. It
    ''' returns False only for a missing entry or an exception, and True otherwise, even when
    ''' nothing was queried. Unlike the association helper, it does not check NotListening or
    ''' StopCreate.
    ''' </summary>
    Friend Function Devices_05_XDS_AdditionalDetails_Util_NodeNaming(CDIndex As Integer, SyncScanType As ZW_ConstantsEnums.SyncType, ByRef Res As ControllerFunction, Optional NoQueue As Boolean = False) As Boolean
        Const SubName As String = "Devices_05_AdditionalDetails_Util_NodeNaming"
        Dim CD As clsDevicesInfo = Nothing

        Dim NI As ZWaveAPI = Nothing

        LogDebug(SubName, Nothing, "")
        Try
            Try
                CD = colDevicesCreate(CDIndex)
            Catch ex As Exception
                CD = Nothing
            End Try
            If CD Is Nothing Then Return False


            If CD.CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_NODE_NAMING) Then

                ' Values from the last sync are copied from the found device, with Nothing
                ' normalised to an empty string so that Trim below can run.
                If CD.FoundDevice IsNot Nothing Then
                    'Update from last sync
                    CD.Node_Name_Retrieved = CD.FoundDevice.ZWRoot.Node_Name_Retrieved
                    If CD.Node_Name_Retrieved Is Nothing Then CD.Node_Name_Retrieved = ""
                    CD.Node_Location_Retrieved = CD.FoundDevice.ZWRoot.Node_Location_Retrieved
                    If CD.Node_Location_Retrieved Is Nothing Then CD.Node_Location_Retrieved = ""
                End If

                ' The node is queried only when no name is known or on a full sync, so a name kept
                ' from the previous sync avoids the round trip.
                If String.IsNullOrEmpty(CD.Node_Name_Retrieved.Trim()) Or SyncScanType = ZW_ConstantsEnums.SyncType.Full Then
                    LogInfo("Getting node name and location name from node " & CD.Node_ID.ToString() & "...", Res, "")
                    NI = DM.GetNodeIF(CD.Node_ID, MyNetwork().HomeID)

                    ' Location is requested before the name. Each reply is passed through
                    ' FilterCharacters, and a blank result is stored as an empty string so that a
                    ' default applies.
                    Dim NodeLocation As String = NI.App.NODE_NAMING_NODE_LOCATION_GET(CD.Node_ID)
                    NodeLocation = FilterCharacters(NodeLocation)

                    If Not String.IsNullOrEmpty(NodeLocation.Trim()) Then
                        LogInfo("Node " & CD.Node_ID.ToString() & " reports it's location is: " & NodeLocation, Res, "")
                        CD.Node_Location_Retrieved = NodeLocation
                    Else
                        LogInfo("Node " & CD.Node_ID.ToString() & " did not report it's location or location not set, using the default location.", Res, "")
                        CD.Node_Location_Retrieved = ""
                    End If

                    Dim NodeName As String = NI.App.NODE_NAMING_NODE_NAME_GET(CD.Node_ID)
                    NodeName = FilterCharacters(NodeName)

                    If Not String.IsNullOrEmpty(NodeName.Trim()) Then
                        LogInfo("Node " & CD.Node_ID.ToString() & " reports it's name is: " & NodeName, Res, "")
                        CD.Node_Name_Retrieved = NodeName
                    Else
                        LogInfo("Node " & CD.Node_ID.ToString() & " did not report it's name or name not set, using the default name.", Res, "")
                        CD.Node_Name_Retrieved = ""
                    End If

                    ' The entry is written back only when the node was actually queried.
                    colDevicesCreate(CDIndex) = CD


                End If
            End If
            Return True
        Catch ex As Exception
            LogError("Exception getting the Node Naming information for node " & CD.Node_ID.ToString() & ": " & ex.Message, Res, "")
            Return False
        End Try
    End Function

End Class

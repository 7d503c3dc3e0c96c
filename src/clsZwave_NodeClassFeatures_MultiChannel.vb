Imports System.Collections.ObjectModel
Imports Zensys.ZWave
Imports Zensys.ZWave.CommandClasses
Imports Zensys.ZWave.Devices
Imports Zensys.ZWave.Xml.Application
Imports Zensys.ZWave.Proprietary
Imports Zensys.Util

Partial Class clsZwave
    Inherits Object

    ' This stores all of the devices we will create or update

#Region "Class Processing"
    ''' <summary>
    ''' Merges the node's non-secure and secure command classes into one list with no duplicates.
    ''' Returns Nothing when CD or the network is missing, or on an exception. Returns an empty
    ''' array when the node reports no classes.
    ''' </summary>
    Private Function Devices_06_NodeClassFeatures_GetClasses(ByRef CD As ZUpdate.clsDevicesInfo, ByRef Res As ControllerFunction) As Zensys.ZWave.CommandClasses.Types()
        If CD Is Nothing Then Return Nothing

        ' Used to collect Command classes
        Dim CCList As New SortedList

        Try
            If MyNetwork() Is Nothing Then Return Nothing
            ' Try to find all Command Classes
            ' Combine NonSec and Sec CC into a single list.
            If MyNetwork.Classes_Present(CD.Node_ID) Then
                If MyNetwork.Classes_Supported(CD.Node_ID) IsNot Nothing Then
                    If MyNetwork.Classes_Supported(CD.Node_ID).Length > 0 Then
                        For Each CC As Zensys.ZWave.CommandClasses.Types In MyNetwork.Classes_Supported(CD.Node_ID)
                            Try
                                ' Keyed by the class name, so a class listed as both secure and
                                ' non-secure is added once. The secure list only adds classes not
                                ' already seen.
                                If CCList.ContainsKey(CC.ToString) = False Then CCList.Add(CC.ToString, CC)
                            Catch ex As Exception

                            End Try
                        Next
                    End If
                End If
            End If
            If MyNetwork.Secure_Classes_Present(CD.Node_ID) Then
                If MyNetwork.Classes_Supported_Secure(CD.Node_ID) IsNot Nothing Then
                    If MyNetwork.Classes_Supported_Secure(CD.Node_ID).Length > 0 Then
                        For Each CC As Zensys.ZWave.CommandClasses.Types In MyNetwork.Classes_Supported_Secure(CD.Node_ID)
                            Try
                                If CCList.ContainsKey(CC.ToString) = False Then CCList.Add(CC.ToString, CC)
                            Catch ex As Exception

                            End Try
                        Next
                    End If
                End If
            End If
        Catch ex As Exception
            LogError("Exception (Error) gathering classes in Step 6: " & ex.Message, Res)
            Return Nothing
        End Try



        Try
            Dim tempCC As New List(Of Zensys.ZWave.CommandClasses.Types)
            If CCList Is Nothing Then Return tempCC.ToArray
            If CCList.Count < 1 Then Return tempCC.ToArray
            ' GetByIndex walks the SortedList in key order, so the array is sorted by class name
            ' text, not by numeric class value.
            For Cnt As Integer = 0 To CCList.Count - 1
                ' Get command class information for this node
                tempCC.Add(CCList.GetByIndex(Cnt))
            Next
            Return tempCC.ToArray
        Catch ex As Exception
            LogError("Exception (Error) grouping classes in Step 6: " & ex.Message, Res)
        End Try

        ' Reached only when building the array throws.
        Return Nothing

    End Function

    ' This routine does some initial work on certain classes for ALL nodes.  
    ' We get some general information and create class devices if necessary
    ' after that
    Private Sub Devices_06_XDS_NodeClassFeatures_Util_NonMulti(ByVal CDIndex As Integer, ByRef Classes() As Zensys.ZWave.CommandClasses.Types, ByRef MICheck As SortedList, ByRef NoQueue As Boolean, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, ByRef Res As ControllerFunction)
        ' Creates children with index -1 for the node's root-level classes. METER goes to its own
        ' handler, and the others go to the main handler unless a device-specific rule skips them.
        Const FuncRef = "Devices_06_NodeClassFeatures_Util_NonMulti"
        LogDebug(FuncRef)
        ' Now we start by getting the node information from the network
        Dim CD As ZUpdate.clsDevicesInfo = Nothing
        Try
            Try
                CD = DirectCast(colDevicesCreate.Item(CDIndex), ZUpdate.clsDevicesInfo)
            Catch ex As Exception
                CD = Nothing
            End Try
            If CD Is Nothing Then Exit Sub
            ' An abort requested before the node starts ends the work with nothing created.
            If Res IsNot Nothing Then If Res.Abort Then Exit Sub
            If MyNetwork() Is Nothing Then Exit Sub
            ' Runs only when the network reports at least one class list, secure or non-secure,
            ' for this node.
            If MyNetwork.Classes_Present(CD.Node_ID) = True Or MyNetwork.Secure_Classes_Present(CD.Node_ID) = True Then

                If Classes IsNot Nothing Then
                    If Classes.Length > 0 Then
                        For Cnt = 0 To Classes.Length - 1
                            ' The abort is checked before each class, so children made earlier are
                            ' kept.
                            If Res IsNot Nothing Then If Res.Abort Then Exit Sub
                            If Valid_Device_Command_Class(Classes(Cnt)) = False Then Continue For
                            ' Class 49 is dropped for HSM100 before any branch, so neither the
                            ' METER nor the SENSOR_MULTILEVEL path sees it.
                            If IsHSM100(CD) And Classes(Cnt) = 49 Then Continue For

                            If Classes(Cnt) = CommandClassType.METER Then
                                ' This class is special.  We will skip it here because it will be handled
                                ' further down in the function
                                LogDebug("xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx")
                                LogDebug("  Creating Non-MultiInstance (D) METER child devices of node " & CD.Node_ID.ToString & " of class " & Classes(Cnt).ToString)
                                LogDebug("xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx")
                                Devices_06_XDS_NodeClassFeatures_ClassUtil_METER(CDIndex, Classes(Cnt), NoQueue, SyncScanType, Res, -1)

                            ElseIf Classes(Cnt) = CommandClassType.SENSOR_MULTILEVEL Then

                                ' Temp/humidity units of this model get no SENSOR_MULTILEVEL
                                ' child.
                                If IsHomeManageablesTempHumidity(CD) Then
                                ElseIf IsHSM100(CD) Then
                                    ' Well, this SENSOR_MULTILEVEL is already baked in to the Main Sensor.  No sub devices needed
                                Else
                                    ' This class is special.  We will skip it here because it will be handled
                                    ' further down in the function
                                    LogDebug("xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx")
                                    LogDebug("  Creating Non-MultiInstance (SM) child device of node " & CD.Node_ID.ToString & " of class " & Classes(Cnt).ToString)
                                    LogDebug("xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx")
                                    Devices_06_NodeClassFeatures_ClassUtil_Main(CDIndex, Classes(Cnt), NoQueue, SyncScanType, Res, -1)
                                End If
                            Else
                                If IsCooperSceneController(CD) And Classes(Cnt) = 34 Then Continue For
                                If IsHomeManageablesTempHumidity(CD) And Classes(Cnt) = 49 Then Continue For
                                If IsHSM100(CD) And Classes(Cnt) = 49 Then Continue For
                                If IsAeonDSB05ZW_US(CD) And Classes(Cnt) = 49 Then Continue For 'This device's class support is so buggy, the behavior cannot be relianced upon
                                If CD.Manufacturer_ID = 139 And Classes(Cnt) = 118 Then Continue For 'This device's class support is so buggy, the behavior cannot be relianced upon

                                ' This class is not a special class which requires further processing
                                LogDebug("xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx")
                                LogDebug("  Creating Non-MultiInstance (E) child device of node " & CD.Node_ID.ToString & " of class " & Classes(Cnt).ToString)
                                LogDebug("xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx")
                                Devices_06_NodeClassFeatures_ClassUtil_Main(CDIndex, Classes(Cnt), NoQueue, SyncScanType, Res, -1)
                            End If
                            ' The operation time is refreshed after each class only while no abort
                            ' is pending.
                            If Res IsNot Nothing Then If Res.Abort = False Then Res.OperationTime = Date.Now
                        Next
                    End If
                End If

                Try
                    ' Writes CD back to its slot, and a failed write is ignored.
                    colDevicesCreate.Item(CDIndex) = CD
                Catch ex As Exception
                End Try
            End If
        Catch ex As Exception
            LogDebug("Exception in SyncNodes_Step2_ClassSubDevices_NonMulti: " & ex.Message)
            LogError("Devices may not have been created properly due to an exception in SyncNodes_Step2_ClassSubDevices_NonMulti(" & Erl.ToString & "): " & ex.Message)
        End Try

    End Sub

    ' This routine processes Multi-CHANNEL class devices
    Private Function Devices_06_XDS_NodeClassFeatures_Multi_CHANNEL(ByVal CDIndex As Integer, ByRef Classes() As Zensys.ZWave.CommandClasses.Types, ByRef DidMulti As Boolean, ByRef NoQueue As Boolean, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, ByRef Res As ControllerFunction) As Boolean
        ' A missing or non-clsDevicesInfo entry at CDIndex makes the cast fail, and the function
        ' then returns False.
        Dim CD As ZUpdate.clsDevicesInfo = Nothing
        Try
            CD = DirectCast(colDevicesCreate.Item(CDIndex), ZUpdate.clsDevicesInfo)
        Catch ex As Exception
            CD = Nothing
        End Try
        If CD Is Nothing Then Return False
        If Res IsNot Nothing Then If Res.Abort Then Return False

        Dim NodeIF As ZWaveAPI = Nothing
        LogDebug("Devices_06_NodeClassFeatures_Multi_CHANNEL")
        Try

            ' Create a container to store all end-point information.  We will want to know numbers even
            ' if the same numeber shows up with different casing
            Dim CE As New List(Of Class_NoObfuscation.MCPacket)
            Dim CapReport As Byte()
            Dim LastCapReport As Byte()

            Dim Endpoints As Byte = 0
            ' Determine if we already know the number of end-points
            If CD.Multi_Channel = ZW_ConstantsEnums.Multi_Channel_Status.Channel AndAlso CD.Multi_Channel_Endpoints > 0 Then
                ' We already know how many endpoints we have
                If CD.Multi_Channel_Endpoint_Caps IsNot Nothing AndAlso CD.Multi_Channel_Endpoint_Caps.Count = CD.Multi_Channel_Endpoints Then
                    ' We already know the caps.  This is VERY unlikely
                    If SyncScanType <> ZW_ConstantsEnums.SyncType.Full Then
                        ' End point count and caps are both known, so non-full scans skip all
                        ' queries and still report DidMulti.
                        DidMulti = True
                        Return True
                    End If
                End If
                ' The count is known but the caps are incomplete, or this is a full scan.
                ' Capabilities are queried again using the stored count.
                Endpoints = CD.Multi_Channel_Endpoints
                MyNetwork.Multi_Channel_Endpoints(CD.Node_ID) = CD.Multi_Channel_Endpoints
            Else
                ' Get the number of end-points first
                NodeIF = Globals.DM.GetNodeIF(CD.Node_ID, MyNetwork.HomeID)
                ' The end point report is read by position: byte 0 must be the MULTI_CHANNEL_V2
                ' class, byte 1 the report command 8, and byte 3 holds the count in its low 7
                ' bits. For example, 133 And 127 gives 5 end points, so the count is never above
                ' 127.
                Dim EndPoint_Result As Byte() = NodeIF.App.MULTI_CHANNEL_MULTI_CHANNEL_END_POINT_GET(CD.Node_ID)
                If EndPoint_Result Is Nothing Then Return False
                If EndPoint_Result.Length < 4 Then Return False
                If EndPoint_Result(0) <> CommandClassType.MULTI_CHANNEL_V2 Then Return False
                If EndPoint_Result(1) <> 8 Then Return False
                Dim c1 As Boolean = False ' Flag for Individual End-point
                Dim c2 As Boolean = False ' Flag for Aggregate End-point
                If EndPoint_Result(2) And 128 = 128 Then c1 = True
                If EndPoint_Result(2) And 64 = 64 Then c2 = True
                Endpoints = EndPoint_Result(3) And 127
                ' Power strips always use 6 end points, whatever the report says.
                If IsAEONEnergyPowerStrip(CD) Then Endpoints = 6
                ' Zero end points returns False, and nothing is stored on CD.
                If Endpoints < 1 Then Return False
                Dim sEndpointInformation As String = ""
                If (Res IsNot Nothing) Then
                    If (Res.Abort = True) Then
                        Return False
                    End If
                End If
                ' Yes, I am aware that we are saving here outside of SyncronizeLock().  The MultiChannel information is not used later on and
                ' we don't want to miss this correct information.
                CD.Multi_Channel_Endpoints = Endpoints
                Try
                    colDevicesCreate.Item(CDIndex) = CD
                Catch ex As Exception
                End Try
            End If

            ' End-points begin at 1
            LastCapReport = Nothing
            ' The Byte counter is safe because Endpoints is at most 127.
            For EPCount As Byte = 1 To Endpoints
                ' Get the MULTI_CHANNEL class capabilities for this particular
                ' end-point
                NodeIF = Globals.DM.GetNodeIF(CD.Node_ID, MyNetwork.HomeID)
                ' Power strip end points 5 and 6 are not queried. They reuse the last report that
                ' passed the length check, which may belong to an earlier end point.
                If EPCount > 4 AndAlso IsAEONEnergyPowerStrip(CD) Then
                    CapReport = LastCapReport
                Else
                    CapReport = NodeIF.App.MULTI_CHANNEL_MULTI_CHANNEL_CAPABILITY_GET(CD.Node_ID, EPCount)
                End If
                ' End points with a missing or short report get no caps entry and no children.
                If CapReport Is Nothing Then Continue For
                If CapReport.Length < 5 Then Continue For
                LastCapReport = CapReport
                ' Reports from the wrong class or command are logged and skipped, but they still
                ' became LastCapReport above.
                If CapReport(0) <> CommandClassType.MULTI_CHANNEL_V2 Then
                    LogDebug("Error, expected command class MULTI_CHANNEL_V2 from node " & CD.Node_ID.ToString _
                            & ", but got " & CapReport(0).ToString & " instead.")
                    Continue For
                End If
                If CapReport(1) <> 10 Then
                    LogDebug("Error, expected command class MULTI_CHANNEL_V2/CAPABILITY_REPORT from node " & CD.Node_ID.ToString _
                            & ", but got " & CapReport(1).ToString & " instead.")
                    Continue For
                End If
                If (CapReport(2) And 127) <> EPCount AndAlso Not (EPCount > 4 AndAlso IsAEONEnergyPowerStrip(CD)) Then
                    LogDebug("Error, expected command class MULTI_CHANNEL_V2/CAPABILITY_REPORT number " & EPCount.ToString & " from node " & CD.Node_ID.ToString _
                            & ", but got " & (CapReport(2) And 127).ToString & " instead.")
                    Continue For
                End If
                Dim eGeneric As Zensys.ZWave.GenericDevices.Types
                Dim eSpecific As Zensys.ZWave.GenericDevices.SpecificDeviceTypes
                ' Bytes 3 and 4 are the generic and specific device types. Command classes follow
                ' from byte 5 on.
                eGeneric = CapReport(3)
                eSpecific = CapReport(4)

                ' We have the generic and specific device types.
                ' Now gather all of the command classes which are a part of this
                ' end-point
                Dim MCCE As New Class_NoObfuscation.MCPacket
                MCCE.EP = EPCount
                MCCE.Generic = eGeneric
                MCCE.Specific = eSpecific
                MCCE.CC = New List(Of Zensys.ZWave.CommandClasses.Types)
                Dim sEndpointInformation As String = ""
                For Cnt = 5 To CapReport.Length - 1
                    Dim DevType As Zensys.ZWave.CommandClasses.Types = CapReport(Cnt)
                    ' Class 128 is left out of HSM100 end point lists.
                    If IsHSM100(CD) And DevType = 128 Then Continue For
                    MCCE.CC.Add(DevType)
                    If String.IsNullOrEmpty(sEndpointInformation) Then
                        sEndpointInformation = DevType.ToString
                    Else
                        sEndpointInformation &= ", " & DevType.ToString
                    End If
                Next
                ' Add this specific end-point to the collection
                CE.Add(MCCE)
                ' All done creating end-point structure
                ' Now we will save the capabilities in the database
                If CD.Multi_Channel_Endpoint_Caps Is Nothing Then CD.Multi_Channel_Endpoint_Caps = New List(Of Class_NoObfuscation.MCPacket)
                ' Added only when the list does not already hold an equal packet, so rescans do
                ' not grow the list for equal entries.
                If CD.Multi_Channel_Endpoint_Caps.Contains(MCCE) = False Then
                    CD.Multi_Channel_Endpoint_Caps.Add(MCCE)
                End If
                ' All done
                ' Now we will create devices as needed for each endpoint
                ' The device code XS can handle it
                Try
                    colDevicesCreate.Item(CDIndex) = CD
                Catch ex As Exception

                End Try
                If (Res IsNot Nothing) Then
                    If (Res.Abort = True) Then
                        Return False
                    End If
                End If
                ' We don't need to do anything more here right now.
            Next

            ' All done with end-point capabilities
            ' Now create the devices
            ' Our end-point collection is "CE"
            Dim MICheck As New SortedList
            ' Devices are created only after every end point has been queried. An abort during the
            ' query loop therefore creates no end point children.
            For Each Endpoint As Class_NoObfuscation.MCPacket In CE
                If Endpoint.CC Is Nothing Then Continue For
                If Endpoint.CC.Count < 1 Then Continue For
                For Each CC As Zensys.ZWave.CommandClasses.Types In Endpoint.CC
                    If Valid_Device_Command_Class(CC) Then
                        ' This class should be sub-divided into sub-devices
                        ' First, process the end-point information.
                        Dim EPCount As Integer = Endpoint.EP

                        ' Now we have an item to process.  We have the command class
                        ' and instance we need to create.
                        LogInfo("Processing Information for Node " & CD.Node_ID.ToString & " Multi-CHANNEL Command Class of " _
                                & Replace(CC.ToString, "COMMAND_CLASS_", "") & ", Endpoint " & EPCount.ToString)
                        If (IsDanfossRXZ_123(CD) Or IsDanfossRXZ(CD)) And CC = 128 Then Continue For ' Causes unexpected command result on these device types
                        ' Set after the Danfoss skip, so a skipped class alone does not mark the
                        ' node as multi.
                        DidMulti = True
                        Try
                            ' Each class used on any end point is recorded once under "K" plus its
                            ' number. A repeat Add throws and is ignored.
                            MICheck.Add("K" & Convert.ToInt32(CC).ToString, CC)
                        Catch ex As Exception

                        End Try
                        Try
                            ' All outside these try statement no longer deal with the Command Class byte of the command
                            ' class.
                            If System.Enum.IsDefined(GetType(Zensys.ZWave.CommandClasses.Types), CC) And EPCount > 0 Then
                                LogDebug("ooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooo")
                                LogDebug("  Creating Multi-Channel child of node " & CD.Node_ID.ToString & " of class " & CC.ToString & " and Instance=" & EPCount.ToString)
                                LogDebug("ooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooo")
                                ' Now we have an item to process.  We have the command class
                                ' and instance we need to create.
                                If IsAEONEnergyPowerStrip(CD) AndAlso CC = 37 Then
                                    ' On power strips, class 37 children are made only for end
                                    ' points 1 to 4.
                                    If EPCount > 4 Then Continue For
                                End If
                                If IsAEONWallMote(CD) = True AndAlso CC = 91 Then
                                    'This class is handled in device 51
                                    Continue For
                                End If
                                ' The end point number is passed as the child index. Non-channel
                                ' children use -1.
                                Devices_06_NodeClassFeatures_ClassUtil_Main(CDIndex, CC, NoQueue, SyncScanType, Res, EPCount)
                            End If
                        Catch ex As Exception
                            LogWarning("Exception getting multi-CHANNEL information for node " & CD.Node_ID.ToString & ":=" & ex.Message)
                        End Try
                    End If
                Next
                If (Res IsNot Nothing) Then
                    If (Res.Abort = True) Then
                        Return False
                    End If
                End If
            Next
            ' Root-level classes are handled after the end points, each with index -1, so end
            ' point children are created first.
            Devices_06_XDS_NodeClassFeatures_Util_NonMulti(CDIndex, Classes, MICheck, NoQueue, SyncScanType, Res)
            Try
                colDevicesCreate.Item(CDIndex) = CD
            Catch ex As Exception
            End Try

        Catch ex As Exception
            LogDebug("Exception in SyncNodes_Step2_ClassSubDevices_Multi_Channel: " & ex.Message)
            ' Any exception in the end point work returns False. Children created before it are
            ' kept.
            Return False
        End Try

        ' No action was taken
        Return True
    End Function

    ' This routine processes Multi-Instance class devices
    Private Function Devices_06_XDS_NodeClassFeatures_Multi_INSTANCE(ByVal CDIndex As Integer, ByRef Classes() As Zensys.ZWave.CommandClasses.Types, ByRef DidMulti As Boolean, ByRef NoQueue As Boolean, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, ByRef Res As ControllerFunction) As Boolean
        Dim CD As ZUpdate.clsDevicesInfo = Nothing
        Try
            CD = DirectCast(colDevicesCreate.Item(CDIndex), ZUpdate.clsDevicesInfo)
        Catch ex As Exception
            CD = Nothing
        End Try
        If (Res IsNot Nothing) Then
            If (Res.Abort = True) Then
                Return False
            End If
        End If

        LogDebug("Devices_06_NodeClassFeatures_Multi_INSTANCE")

        ' Declare temporary variables
        If CD Is Nothing Then Return False
        If Classes Is Nothing Then Return False
        ' An empty class list counts as success but leaves DidMulti unchanged.
        If Classes.Length < 1 Then Return True
        Dim sEndpointInformation As String = ""

        Dim NodeIF As ZWaveAPI = Nothing

        ' Begin session
        Try
            ' Cached instance info skips every class on non-full scans. A full scan queries them
            ' all again.
            If CD.Multi_Instance_Info.MICC <> 0 Then
                If CD.Multi_Instance_Info.MICCCount > 0 Then
                    ' This node already has channel information
                    If SyncScanType <> ZW_ConstantsEnums.SyncType.Full Then
                        DidMulti = True
                        Return True
                    End If
                End If
            End If

            For Index As Integer = 0 To Classes.Length - 1
                If Valid_Device_Command_Class(Classes(Index)) = False Then Continue For
                Dim tempCC As Zensys.ZWave.CommandClasses.Types = Classes(Index)

                ' Danfoss devices get no child for class 128.
                If Classes(Index) = 128 And (IsDanfossRXZ(CD) Or IsDanfossRXZ_123(CD)) Then Continue For
                ' DidMulti is set for every valid class that is tried, even when the node reports
                ' no instances for it.
                DidMulti = True
                Try
                    ' Find the command class which supports MULTI_INSTANCE
                    ' No more try catch here so errors can be reported
                    NodeIF = Globals.DM.GetNodeIF(CD.Node_ID, MyNetwork.HomeID)
                    Dim MI() As Byte = NodeIF.App.MULTI_INSTANCE_MULTI_INSTANCE_GET(CD.Node_ID, Classes(Index))
                    ' A missing, short or unexpected report skips this class entirely, so it gets
                    ' neither instance children nor the non-instance fallback below.
                    If MI Is Nothing OrElse MI.Length < 4 OrElse MI(0) <> 96 OrElse MI(1) <> 5 Then
                        Continue For
                    End If
                    Dim eCC As Zensys.ZWave.CommandClasses.Types = MI(2)
                    Dim ICount As Byte = MI(3)
                    ' Only if this is the same command class as the class it supports
                    If System.Enum.IsDefined(GetType(Zensys.ZWave.CommandClasses.Types), eCC) And ICount > 1 And eCC = tempCC Then
                        ' Add the data to the node
                        CD.Multi_Instance_Info = New Class_NoObfuscation.MIPacket
                        CD.Multi_Instance_Info.MICC = eCC
                        CD.Multi_Instance_Info.MICCCount = MI(3)
                        Try
                            colDevicesCreate.Item(CDIndex) = CD
                        Catch ex As Exception
                        End Try
                        For Instance As Integer = 1 To ICount
                            LogDebug("ooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooo")
                            LogDebug("  Creating Multi-Instance child of node " & CD.Node_ID.ToString & " of class " & eCC.ToString & " and Instance=" & Instance.ToString)
                            LogDebug("ooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooo")
                            LogInfo("Processing Information for Node " & CD.Node_ID.ToString & " Multi-INSTANCE Command Class of " _
                                    & Replace(eCC.ToString, "COMMAND_CLASS_", "") & ", Instance " & Instance.ToString)
                            Devices_06_NodeClassFeatures_ClassUtil_Main(CDIndex, eCC, NoQueue, SyncScanType, Res, Instance)
                        Next
                    Else
                        eCC = tempCC
                        If System.Enum.IsDefined(GetType(Zensys.ZWave.CommandClasses.Types), eCC) Then
                            LogDebug("xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx")
                            LogDebug("  Creating Non-MultiInstance (B) child device of node " & CD.Node_ID.ToString & " of class " & eCC.ToString)
                            LogDebug("xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx")
                            Devices_06_NodeClassFeatures_ClassUtil_Main(CDIndex, eCC, NoQueue, SyncScanType, Res, -1)
                        End If
                    End If

                Catch ex As Exception
                    ' A failure on one class is logged, and the loop goes on with the next class.
                    LogWarning("Exception getting multi-instance information for node " & CD.Node_ID.ToString & ":=" & ex.Message, Res)
                End Try
            Next
            Try
                colDevicesCreate.Item(CDIndex) = CD
            Catch ex As Exception
            End Try
        Catch ex As Exception
            LogDebug("Exception in SyncNodes_Step2_ClassSubDevices_Multi_Instance: " & ex.Message)
            Return False
        End Try

        ' No action was taken
        Return True
    End Function
#End Region

End Class

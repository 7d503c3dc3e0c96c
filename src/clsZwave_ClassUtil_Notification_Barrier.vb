' Two interview routines of the partial clsZwave class build per-command-class data for a node's
' Notification and Barrier Operator support. Each loads the node's clsDevicesInfo from
' colDevicesCreate by index and returns early if it is missing or if the caller's Res has Abort
' set. It then queries the node through the interface from DM.GetNodeIF and stores
' clsZWaveDataV3dot0 entries by indexing the device info with ccType, Instance and, for
' notifications, the notification type. SyncScanType decides whether lists already stored, for
' example from an import, are reused or fetched again from the node.
Option Explicit On
Imports System.IO.Ports
Imports System.IO
Imports System.Threading
Imports HomeSeerAPI
Imports System.Text
Imports System.Security.Cryptography
Imports System.Web

Partial Class clsZwave

#Region "DEVICES CYCLE_1 Code by ccType"
    ''' <summary>
    ''' This section discovers the devices and their parent/child relationships.
    ''' </summary>
    ''' <param name="CDIndex"></param>
    ''' <param name="CI"></param>
    ''' <param name="ccType"></param>
    ''' <param name="vByte"></param>
    ''' <param name="NoQueue">
    ''' When adding commands to the Class queue this value indicates whether the command should be
    ''' added to the bottom of the queue or top. Generally sensors and other non-controlling devices
    ''' are set to "Priority" so that their data is updated quickly.
    ''' </param>
    ''' <param name="Instance"></param>
    ''' <param name="SyncScanType"></param>
    ''' <remarks></remarks>
    Private Sub Devices_06_XDS_NodeClassFeatures_ClassUtil_NOTIFICATION _
    (ByVal CDIndex As Integer, ByRef CI As clsZWaveDataV3dot0,
        ByVal ccType As Zensys.ZWave.CommandClasses.Types, ByRef vByte As Byte,
        ByRef NoQueue As Boolean, ByRef Instance As Integer, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, ByRef Res As ControllerFunction)

        ' Passed to Handle_Notification_Supported_Report and not read again in this routine.
        Dim bReportFlag As Boolean
        Dim b() As Byte
        ' Set only when the class version is unknown or below 2; it makes Part B store a fallback
        ' version 1 entry for the whole class.
        Dim errorCondition As Boolean = False
        Dim CDI As clsDevicesInfo = Nothing
        Try
            ' A failed lookup is treated the same as a missing device, and the routine returns
            ' without doing anything.
            CDI = colDevicesCreate(CDIndex)
        Catch ex As Exception
            CDI = Nothing
        End Try
        If CDI Is Nothing Then Exit Sub

        ' Res is optional; when present, its Abort flag is checked here and again after each node
        ' request, so a cancelled interview stops between steps.
        If Not Res Is Nothing Then
            If Res.Abort = True Then Exit Sub
        End If

        Util.LogDebug("Devices_06_NodeClassFeatures_ClassUtil_NOTIFICATION")

        If ccType <> Zensys.ZWave.CommandClasses.Types.Notification Then Exit Sub

        Dim App As ZWaveAPI = Nothing
        ' Version 1 of the class is only handled during a Full sync; any other sync type returns
        ' before the node is contacted.
        If CI.CommandClass = Zensys.ZWave.CommandClasses.Types.Notification Then
            If CI.CommandClass_Version = 1 Then
                If SyncScanType <> ZW_ConstantsEnums.SyncType.Full Then Exit Sub
            End If
        End If
        ' For version 2 or higher, a node that already has stored notification types is rescanned
        ' only on a Full sync. A node without stored types goes on even during a lighter sync.
        If CI.CommandClass = Zensys.ZWave.CommandClasses.Types.Notification Then
            If CI.CommandClass_Version > 1 Then
                If Not CDI.Notification_Types Is Nothing Then
                    If CDI.Notification_Types.Count > 0 Then
                        If SyncScanType <> ZW_ConstantsEnums.SyncType.Full Then Exit Sub
                    End If
                End If
            End If
        End If

        Try
            ' Starts from the stored list so that it can stand in when the node fails to answer
            ' the supported request.
            Dim Notification_Types() As ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE = Nothing
            If CDI.Notification_Types IsNot Nothing Then
                If CDI.Notification_Types.Count > 0 Then Notification_Types = CDI.Notification_Types
            End If

            App = DM.GetNodeIF(CDI.Node_ID, MyNetwork.HomeID)

            ' 255 marks an unknown version, so the node is asked. For example, a reply of 1 would
            ' still fail the next test and take the errorCondition path.
            If vByte = 255 Then vByte = App.App.VERSION_VERSION_CLASS_GET_CD(CDI, Zensys.ZWave.CommandClasses.Types.Notification)

            ' Versions below 2, or a version that stays unknown, leave the Try block with
            ' errorCondition set. The code after the Try then records a plain version 1 entry.
            If vByte < 2 Or vByte = 255 Then
                errorCondition = True
                Exit Try
            End If

            Dim bLevelResponse As Boolean = False
            b = App.App.NOTIFICATION_NOTIFICATION_SUPPORTED_GET(CDI.Node_ID, Instance)

            If b IsNot Nothing Then
                ' A failed request comes back as the five bytes of the text ERROR rather than as a
                ' report, so the reply length and text are checked before parsing.
                If b.Length = 5 Then
                    If Encoding.Default.GetString(b) = "ERROR" Then
                        If Notification_Types IsNot Nothing AndAlso Notification_Types.Length > 0 Then
                            'we already have notifications types so ignore the retrieve error
                        Else
                            Util.LogWarning("Node " & CDI.Node_ID.ToString & " did not respond to the Notification Supported request.", Res)
                            Exit Sub
                        End If
                    End If
                End If
            End If

            If Not Res Is Nothing Then
                If Res.Abort = True Then Exit Sub
            End If
            ' These device checks are made before parsing and are passed to the report handler as
            ' bLevelResponse.
            If IsFortrezZValve_WV01_Original(CDI) Then bLevelResponse = True
            If IsFortrezZSiren(CDI) Then bLevelResponse = True

            ' This water sensor is given a fixed Water type and its supported report is not used.
            If IsFortrezZWaterSensor_WWA02(CDI) Then
                Dim tmpBTList As New List(Of ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE)
                tmpBTList.Add(ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Water)
                Notification_Types = tmpBTList.ToArray
            Else
                If Notification_Types IsNot Nothing AndAlso Notification_Types.Length > 0 AndAlso SyncScanType <> ZW_ConstantsEnums.SyncType.Full Then
                    'do no check for a new supported list unless a Full Sync has been requested and the list contains notifications from the import file
                Else
                    ' Parses the raw supported reply into notification types. When the stored list
                    ' is kept instead, the node's reply is ignored.
                    Notification_Types = ZWApplication.Handle_Notification_Supported_Report(b, bReportFlag, bLevelResponse)
                End If
            End If

            ' With no types there is nothing to build. The routine returns before Part B and
            ' before the final store, so the device info is not written back on this path.
            If Notification_Types Is Nothing OrElse Notification_Types.Length = 0 Then Exit Sub

            'at this point we have a list of Notification types supported by the node
            Dim objT As clsZWaveDevice = Nothing
            Dim tmpS As String = ""
            Dim tmpE As String = ""
            Dim tmpX As New List(Of String)
            Dim flag As Boolean = False

            ' The resolved list is saved on the device info so that later non-Full syncs can skip
            ' the supported request.
            CDI.Notification_Types = Notification_Types

            'Check if we need to handle the Level 1 CC Commands, if so store the node CC with dummy data
            ccType = Zensys.ZWave.CommandClasses.Types.Notification
            CDI(ccType, Instance, -1, -1, -1) = Nothing

            ' CI is ByRef, so clearing it here also clears the caller's variable. Later it is
            ' reassigned for each type in turn, and the caller ends up seeing the last type's
            ' entry, or Nothing.
            CI = Nothing
            Try
                colDevicesCreate(CDIndex) = CDI
            Catch ex As Exception
            End Try

            If Not Res Is Nothing Then
                If Res.Abort = True Then Exit Sub
            End If

            'Assign the NODE CC and Version
            CDI(ccType, Instance, -1, -1, -1) = Nothing
            ' tmpS and tmpX build readable summaries of the supported types and events. They do
            ' not affect what is stored.
            tmpS = "Node " & CDI.Node_ID.ToString & " Supports " & Notification_Types.Length.ToString & " Notification Types: "
            For i As Integer = 0 To Notification_Types.Length - 1
                tmpE = ""
                tmpS &= Notification_Types(i).ToString & " "
                Try
                    flag = False
                    objT = Nothing
                    'check if the device already exists
                    Try
                        ' A lookup exception is treated as no existing device, so a new entry is
                        ' created for this type.
                        objT = Find_Associated_Device_by_ccType_Type(CDI.Node_ID, ccType, Instance, Notification_Types(i))
                    Catch ex As Exception
                        objT = Nothing
                    End Try

                    If objT Is Nothing Then flag = True

                    If flag = True Then
                        ' The three-index form keys the entry by notification type. Each supported
                        ' type gets its own data object under the same class and instance.
                        CI = CDI(ccType, Instance, Notification_Types(i))
                        CI.CommandClass = Zensys.ZWave.CommandClasses.Types.Notification
                        CI.ccs_Type = Notification_Types(i)
                        If vByte <> 255 Then CI.CommandClass_Version = vByte
                        CDI(ccType, Instance, Notification_Types(i)) = CI

                        'set the node app to that of this node
                        App = DM.GetNodeIF(CDI.Node_ID, MyNetwork.HomeID)

                        'Notify supported, Get with Type only.
                        If vByte < 2 Then
                            tmpX.Add(Get_Notification_Type_String(Notification_Types(i), CDI))
                            CDI(ccType, Instance, Notification_Types(i)) = CI
                        ElseIf vByte = 2 Then
                            ' For version 2 the node is not asked for events. Every value of the
                            ' matching local event enum is assumed to be supported. A type with no
                            ' case here leaves tmpBAL empty, and no event list is stored.
                            Dim Se As ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE = Notification_Types(i)
                            Dim tmpBAL As New List(Of Byte)
                            Select Case Se
                                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Access_Control
                                    For Each E In [Enum].GetValues(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_ACCESS_CONTROL))
                                        ' Each enum value is converted to a Byte. A value that
                                        ' does not fit would throw, and the per-type handler below
                                        ' would log it.
                                        tmpBAL.Add(CType(E, Byte))
                                    Next
                                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Home_Security
                                    For Each E In [Enum].GetValues(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_HOME_SECURITY))
                                        tmpBAL.Add(CType(E, Byte))
                                    Next
                                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Clock
                                    For Each E In [Enum].GetValues(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_CLOCK))
                                        tmpBAL.Add(CType(E, Byte))
                                    Next
                                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.CO
                                    For Each E In [Enum].GetValues(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_CO_ALARM))
                                        tmpBAL.Add(CType(E, Byte))
                                    Next
                                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.CO2
                                    For Each E In [Enum].GetValues(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_CO2_ALARM))
                                        tmpBAL.Add(CType(E, Byte))
                                    Next
                                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Emergency
                                    For Each E In [Enum].GetValues(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_EMERGENCY_ALARM))
                                        tmpBAL.Add(CType(E, Byte))
                                    Next
                                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Heat
                                    For Each E In [Enum].GetValues(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_HEAT_ALARM))
                                        tmpBAL.Add(CType(E, Byte))
                                    Next
                                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Power_Management
                                    For Each E In [Enum].GetValues(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_POWER_MANAGEMENT))
                                        tmpBAL.Add(CType(E, Byte))
                                    Next
                                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Smoke
                                    For Each E In [Enum].GetValues(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_SMOKE_ALARM))
                                        tmpBAL.Add(CType(E, Byte))
                                    Next
                                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.System
                                    For Each E In [Enum].GetValues(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_SYSTEM))
                                        tmpBAL.Add(CType(E, Byte))
                                    Next
                                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Water
                                    For Each E In [Enum].GetValues(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_WATER_ALARM))
                                        tmpBAL.Add(CType(E, Byte))
                                    Next
                            End Select
                            Try
                                If Not tmpBAL Is Nothing Then
                                    If tmpBAL.Count > 0 Then
                                        ' The indexer on CI keyed by type holds that type's
                                        ' supported event codes.
                                        CI(Notification_Types(i)) = tmpBAL.ToArray
                                        CDI(ccType, Instance, Notification_Types(i)) = CI
                                    End If
                                End If
                            Catch ex As Exception
                            End Try
                        ElseIf vByte > 2 Then
                            Dim bEvent() As Byte = Nothing
                            ' Version 3 and above ask the node for the events of this one type and
                            ' instance.
                            b = App.App.NOTIFICATION_EVENT_SUPPORTED_GET(CDI.Node_ID, Notification_Types(i), Instance)
                            If b IsNot Nothing Then
                                If b.Length = 5 Then
                                    ' On an ERROR reply the stored event list is cleared first.
                                    ' The reply is still handed to the parser, and the result
                                    ' decides the outcome.
                                    If Encoding.Default.GetString(b) = "ERROR" Then
                                        CI(Notification_Types(i)) = Nothing
                                    End If
                                End If
                            End If
                            bEvent = Nothing
                            bEvent = ZWApplication.Handle_Notification_Event_Supported_Report(Notification_Types(i), b)
                            ' A non-empty event list keeps the entry and adds a summary line. An
                            ' empty list removes the type's entry and sets CI to Nothing, so the
                            ' battery step below skips it.
                            If bEvent IsNot Nothing AndAlso bEvent.Length > 0 Then
                                CI(Notification_Types(i)) = bEvent
                                For Each b2 As Byte In bEvent
                                    If String.IsNullOrEmpty(tmpE) Then
                                        tmpE = Notification_Types(i).ToString & " Supports Events: " & CI.Notification_Event(b2)
                                    Else
                                        tmpE &= ", " & CI.Notification_Event(b2)
                                    End If
                                Next
                                tmpX.Add(tmpE)
                                CDI(ccType, Instance, Notification_Types(i)) = CI
                            Else
                                CDI(ccType, Instance, Notification_Types(i)) = Nothing
                                CI = Nothing
                            End If
                        End If
                    Else
                        ' An existing device keeps its data object; only its type and version are
                        ' refreshed.
                        CI = objT.ZWData
                        CI.ccs_Type = Notification_Types(i)
                        If vByte <> 255 Then CI.CommandClass_Version = vByte
                        CDI(ccType, Instance, Notification_Types(i)) = CI
                        If vByte > 2 Then
                            Dim bEvent() As Byte = Nothing
                            ' Events already stored are reused unless a Full sync was requested.
                            ' In that case no request is sent and no summary line is added.
                            If CI.Notification_Event_Types IsNot Nothing AndAlso CI.Notification_Event_Types.Count <> 0 AndAlso SyncScanType <> ZW_ConstantsEnums.SyncType.Full Then
                                'Ignore NULL Events already saved.
                            Else
                                'set the node app to that of this node, for ALL Remaining loops
                                App = DM.GetNodeIF(CDI.Node_ID, MyNetwork.HomeID)
                                b = App.App.NOTIFICATION_EVENT_SUPPORTED_GET(CDI.Node_ID, Notification_Types(i), Instance)
                                If b IsNot Nothing Then
                                    If b.Length = 5 Then
                                        If Encoding.Default.GetString(b) = "ERROR" Then
                                            CI(Notification_Types(i)) = Nothing
                                        End If
                                    End If
                                End If
                                bEvent = Nothing
                                bEvent = ZWApplication.Handle_Notification_Event_Supported_Report(Notification_Types(i), b)
                                If bEvent IsNot Nothing AndAlso bEvent.Length > 0 Then
                                    CI(Notification_Types(i)) = bEvent
                                    For Each b2 As Byte In bEvent
                                        If String.IsNullOrEmpty(tmpE) Then
                                            tmpE = Notification_Types(i).ToString & " Supports Events: " & CI.Notification_Event(b2)
                                        Else
                                            tmpE &= ", " & CI.Notification_Event(b2)
                                        End If
                                    Next
                                    tmpX.Add(tmpE)
                                    CDI(ccType, Instance, Notification_Types(i)) = CI
                                Else
                                    CDI(ccType, Instance, Notification_Types(i)) = Nothing
                                    CI = Nothing
                                End If
                            End If
                        Else
                            ' For versions up to 2, an existing device only gets its summary text;
                            ' its event list is left as it is.
                            tmpX.Add(Get_Notification_Type_String(Notification_Types(i), CDI))
                            CDI(ccType, Instance, Notification_Types(i)) = CI
                        End If
                    End If

                    ' On battery-powered nodes, polling is turned off for every notification entry
                    ' by zeroing both the rate and the counter.
                    If Not CI Is Nothing Then
                        If CDI.CheckClass(Zensys.ZWave.CommandClasses.Types.Battery) Then
                            CI.PollRate = 0
                            CI.PollCounter = 0
                        End If
                        CDI(ccType, Instance, Notification_Types(i)) = CI
                    End If
                Catch ex As Exception
                    Util.LogError("Exception creating Notification device for type " & Notification_Types(i).ToString & ": " & ex.Message, Res)
                    Util.LogDebug("Exception creating Notification device (Node=" & CDI.Node_ID.ToString & ") for type " & Notification_Types(i).ToString & ": " & ex.Message)
                End Try

                If Not Res Is Nothing Then
                    If Res.Abort = True Then Exit Sub
                End If
            Next
            ' The normal path returns here. Part B and the final store below run only after an
            ' errorCondition exit from the Try or after an exception.
            errorCondition = False
            Exit Sub
        Catch ex As Exception
            Util.LogError("Exception in Class SubDevice (Part A) for CC-NOTIFICATION: " & ex.Message)
        End Try

        Try
            ' errorCondition is set only before CI was cleared, so this still writes into the
            ' caller's object. It is stored with type 0 under the two-index class and instance
            ' key.
            If errorCondition = True Then
                CI.ccs_Type = 0
                CI.CommandClass = Zensys.ZWave.CommandClasses.Types.Notification
                CI.CommandClass_Version = 1
                CDI(ccType, Instance) = CI
            End If
        Catch ex As Exception
            Util.LogError("Exception in Class SubDevice (Part B) for CC-NOTIFICATION: " & ex.Message, Res)
        End Try

        Try
            ' Any exception while storing is ignored.
            colDevicesCreate(CDIndex) = CDI
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Records Barrier Operator support for a node at version 3 or higher. It resolves an unknown
    ''' version, then asks the node which signal subsystems it supports and logs audible and visual
    ''' ones. Priority is accepted but not used in this routine.
    ''' </summary>
    Private Sub Devices_06_XDS_NodeClassFeatures_ClassUtil_BARRIER_OPERATOR _
    (ByVal CDIndex As Integer, ByRef CI As clsZWaveDataV3dot0,
        ByVal ccType As Zensys.ZWave.CommandClasses.Types, ByRef vByte As Byte,
        ByRef Priority As Boolean, ByRef Instance As Integer, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, ByRef Res As ControllerFunction)

        Dim CDI As clsDevicesInfo = Nothing
        Try
            CDI = colDevicesCreate(CDIndex)
        Catch ex As Exception
            CDI = Nothing
        End Try
        If CDI Is Nothing Then Exit Sub

        If ccType <> Zensys.ZWave.CommandClasses.Types.BarrierOperator Then Exit Sub
        ' Only version 3 or above, or the unknown marker 255, goes on. For example, vByte 2
        ' returns here, while 255 is resolved below.
        If vByte < 3 Then
            If vByte <> 255 Then Exit Sub
        End If

        If Not Res Is Nothing Then
            If Res.Abort = True Then Exit Sub
        End If

        Util.LogDebug("Devices_06_NodeClassFeatures_ClassUtil_BARRIER_OPERATOR")

        Dim App As ZWaveAPI = Nothing
        Try
            App = DM.GetNodeIF(CDI.Node_ID, MyNetwork.HomeID)
            ' A resolved version is saved in three places: on CI, in the network's per-node
            ' version table and in the device info. Failures to store are ignored.
            If vByte = 255 Then
                vByte = App.App.VERSION_VERSION_CLASS_GET_CD(CDI, Zensys.ZWave.CommandClasses.Types.BarrierOperator)
                If vByte <> 255 Then
                    CI.CommandClass_Version = vByte
                    Try
                        MyNetwork.CCVersion(CDI.Node_ID, Zensys.ZWave.CommandClasses.Types.BarrierOperator) = vByte
                    Catch ex As Exception
                    End Try
                    Try
                        CDI(ccType, Instance) = CI
                    Catch ex As Exception
                    End Try
                End If
            End If
            ' If the version is still unknown, a warning is logged and the routine returns. A
            ' resolved version below 3 returns quietly.
            If vByte = 255 Then
                Util.LogWarning("Could not get the BARRIER OPERATOR command class version for node " & CDI.Node_ID.ToString & " " & _
                                Util.IIf(Instance > 0, " at endpoint " & Instance.ToString, "") & ".", Res)
                Exit Sub
            ElseIf vByte < 3 Then
                Exit Sub
            End If

            Dim b() As Byte = Nothing

            ' A support list already present is reused when the sync comes from an import or is a
            ' Light sync. Any other sync type queries the node again.
            If Not CI.Support_Byte Is Nothing AndAlso CI.Support_Byte.Length > 0 AndAlso (SyncScanType = ZW_ConstantsEnums.SyncType.From_Import Or SyncScanType = ZW_ConstantsEnums.SyncType.Light) Then
            Else
                ' The request waits for the reply, which comes back in b. A False result skips
                ' parsing, but CI is still stored below.
                If App.App.BARRIER_OPERATOR_BARRIER_OPERATOR_SIGNAL_SUPPORTED_GET(CDI.Node_ID, CI.CommandClass_Instance, b, ZW_ConstantsEnums.eWaitOrNot.Wait) Then
                    If Not b Is Nothing AndAlso b.Length > 2 Then
                        ' At least three bytes are needed, and the first two must match fixed
                        ' header values before the reply is handed to the report handler.
                        If b(0) = &H66 And b(1) = &H5 Then
                            If App.App.Handle_BARRIER_OPERATOR_SIGNAL_SUPPORTED_REPORT(CI, b) Then
                                ' After the handler accepts the report, CI.Support_Byte is read as
                                ' the list of subsystem codes.
                                If Not CI.Support_Byte Is Nothing AndAlso CI.Support_Byte.Length > 0 Then
                                    Dim barrierSignal As ZW_ConstantsEnums.BARRIER_OPERATOR_SUBSYSTEM_TYPE
                                    Dim fnd As Boolean = False
                                    For Each b2 As Byte In CI.Support_Byte
                                        ' Each byte is cast to the subsystem enum. Only audible
                                        ' and visual codes are logged, and any other code leaves
                                        ' fnd unchanged.
                                        barrierSignal = b2
                                        If barrierSignal = ZW_ConstantsEnums.BARRIER_OPERATOR_SUBSYSTEM_TYPE.Audible_Notification Then
                                            Util.LogInfo("Node " & CDI.Node_ID.ToString & " supports Barrier Operator Signal Type: Audible")
                                            fnd = True
                                        ElseIf barrierSignal = ZW_ConstantsEnums.BARRIER_OPERATOR_SUBSYSTEM_TYPE.Visual_Notification Then
                                            Util.LogInfo("Node " & CDI.Node_ID.ToString & " supports Barrier Operator Signal Type: Visual")
                                            fnd = True
                                        End If
                                    Next
                                    ' Logged when the list held neither of the two recognised
                                    ' subsystems.
                                    If fnd = False Then
                                        Util.LogInfo("Node " & CDI.Node_ID.ToString & " does not support Barrier Operator Signal Subsystems or there was a problem retrieving the supported signal list.")
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            ' CI is written back even when no request was made or the reply was rejected, and
            ' store failures are ignored.
            Try
                CDI(ccType, Instance) = CI
            Catch ex As Exception
            End Try
            Try
                colDevicesCreate(CDIndex) = CDI
            Catch ex As Exception
            End Try
        Catch ex As Exception
            Util.LogError("Exception in Class SubDevice for CC-BARRIER_OPERATOR: " & ex.Message)
        End Try
    End Sub

#End Region


End Class

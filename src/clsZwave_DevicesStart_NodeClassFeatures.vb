' Decides whether a Z-Wave device can be polled, tells scene-controller roots apart from their
' button children, and runs the device synchronization and creation pipeline. Devices_00_Start
' fills the shared colDevicesCreate list and then runs the class, manufacturer, security and
' root-device steps in a fixed order. Each step sits in its own Try block, and an exception or
' Res.Abort ends the run. Devices_06_XDS_NodeClassFeatures walks the same list one entry at a
' time: it resolves multi-channel or multi-instance mode, reads wake-up data, creates child
' devices by command class and writes each entry back by index. Res.OperationTime is reset to the
' current time between stages whenever the operation has not been aborted.
Imports HomeSeerAPI
Imports Scheduler

Partial Friend Class clsZwave

    ''' <summary>
    ''' Applies ordered rules, and the first one that matches decides the result. A listening node
    ''' whose only relevant class is 64 returns True at the class 64 test. A non-listening node that
    ''' has class 37 but not class 128 returns True at the class 37 test, because the listening
    ''' check further down is never reached.
    ''' </summary>
    Friend Function IsPollable(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False

        ' A PARENT device must have a valid node ID. A CHILD device that is not flagged PARENT is
        ' never pollable. When both flags are set, only the PARENT branch runs.
        If zd.PARENT Then
            If ZWave_Utils.InvalidNode(zd.Node_ID) Then Return False
        ElseIf zd.CHILD Then
            Return False
        End If

        If zd.ZWData Is Nothing Then Return False

        ' Rejects the device only when all three manufacturer fields hold exactly -1, 0 and 0 and
        ' the root also lists class 133. Any other combination falls through to the later tests.
        If zd.ZWRoot.Manufacturer_ID = -1 And zd.ZWRoot.Manufacturer_Prod_Type = 0 And zd.ZWRoot.Manufacturer_Prod_ID = 0 Then
            If zd.ZWRoot.CheckClass(133) Then Return False
        End If

        ' Node types 1 and 2 are excluded unless one of the two controller checks accepts the
        ' device.
        If (zd.ZWRoot.Node_Type = 2 Or zd.ZWRoot.Node_Type = 1) And Not (IsCooperSceneController(zd) Or IsLevitonWallController(zd)) Then Return False

        ' For class 128 nodes, listening status is asked of the node interface returned by
        ' zd.API(Nothing), keyed by Node_ID.
        If zd.ZWRoot.CheckClass(128) And Not zd.API(Nothing).IsListening(zd.Node_ID) Then Return False

        ' These four class tests come before the LocalRoot, IgnorantNonListener and listening
        ' checks, so any of them is enough to make the device pollable.
        If zd.ZWRoot.CheckClass(38) Then Return True
        If zd.ZWRoot.CheckClass(37) Then Return True
        If zd.ZWRoot.CheckClass(40) Then Return True
        If zd.ZWRoot.CheckClass(41) Then Return True

        ' The remaining devices must have a local root entry, must not be flagged
        ' IgnorantNonListener and must be listening.
        If zd.API(Nothing).LocalRoot(zd.Node_ID) Is Nothing Then Return False
        If zd.ZWRoot.IgnorantNonListener Then Return False
        If Not zd.API(Nothing).IsListening(zd.Node_ID) Then Return False
        If zd.ZWRoot.CheckClass(64) Then Return True

        ' Both this branch and the final line return True. Once the listening check has passed, a
        ' device reaches True whether or not it has class 32.
        If Not zd.ZWRoot.CheckClass(32) Then
            If zd.ZWRoot.Manufacturer_ID = -1 And zd.ZWRoot.Manufacturer_Prod_Type = 0 And zd.ZWRoot.Manufacturer_Prod_ID = 0 Then Return True
        End If
        Return True
    End Function

    ''' <summary>
    ''' Counts as a button only when the device is a child whose own ZWData command class is 45. The
    ''' root-level test in IsSceneController uses the opposite CHILD condition, so one device cannot
    ''' satisfy both checks.
    ''' </summary>
    Friend Shared Function IsSceneControllerButton(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If Not zd.CHILD Then Return False
        If zd.ZWData.CommandClass = 45 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Looks only at the root's class list. A non-child device with no ZWRoot returns False rather
    ''' than being treated as a controller.
    ''' </summary>
    Friend Shared Function IsSceneController(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.CHILD Then Return False
        If zd.ZWRoot Is Nothing Then Return False
        If zd.ZWRoot.CheckClass(45) Then Return True
        Return False
    End Function

#Region "Create New Device Entries"

    ''' <summary>
    ''' Runs the sync steps in a fixed order: build the list, classes, manufacturer (first pass),
    ''' security plus manufacturer (second pass), and root creation. Each step reads and updates
    ''' colDevicesCreate. An exception is logged with its step label and ends the sub without
    ''' running later steps. Res.Abort is checked after every step, and a Nothing Res skips those
    ''' checks.
    ''' </summary>
    Friend Sub Devices_00_Start(ByVal NoQueue As Boolean, ByRef Res As ControllerFunction, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByRef ThisOne As clsZWaveDevice = Nothing, Optional ByVal NewNodeAdded As Byte = 0)
        Dim NumAdded As Integer
        Try
            'Scan Device Instances and XDS Security Classes
            LastCreatedRootDeviceRef = 0

            NumAdded = 0

            ' A fresh list replaces any left from an earlier run. ArrayList.Synchronized wraps
            ' colWrapper, so single list operations go through the wrapper's lock, while both
            ' names refer to the same storage.
            colWrapper = New ArrayList
            colDevicesCreate = ArrayList.Synchronized(colWrapper)

            ' The new-node import path is used only when no specific device is given and
            ' NewNodeAdded is a valid node. Otherwise the general builder scans ThisOne, or every
            ' node when ThisOne is Nothing.
            If ThisOne Is Nothing AndAlso ValidNode(NewNodeAdded) Then
                NumAdded = Devices_01_CreateList_ImportNewNode(Res, NewNodeAdded)
            Else
                'Check each main node for capabilities like secure, failed, classes etc
                NumAdded = Devices_01_CreateList(Res, SyncScanType, ThisOne)
            End If

            If colDevicesCreate Is Nothing Then
                Exit Sub
            End If

            ' With no entries there is nothing for the later steps to process.
            If colDevicesCreate.Count < 1 Then
                Exit Sub
            End If

            ' A count of zero stops only From_Import scans. For example, a Light scan in which
            ' every node is already found adds 0 entries yet still goes through steps 2 to 10 with
            ' the existing list.
            If NumAdded < 1 Then
                If SyncScanType = ZW_ConstantsEnums.SyncType.From_Import Then
                    Exit Sub
                End If
            End If
        Catch ex As Exception
            LogError("Exception (Error) in Device Synchronization/Creation, Step 1: " & ex.Message, Res, "")
            Exit Sub
        End Try

        ' The abort check after step 1 sits outside the Try block, so it runs only when list
        ' building returned normally.
        If Res IsNot Nothing Then
            If Res.Abort Then
                LogWarning("Device synchronization/creation aborted by timeout or by the user.", Res, "")
                Exit Sub
            End If
        End If

        Try
            'this function checks all commmand classes on each device step 2
            Devices_02_Classes(NoQueue, SyncScanType, Res, False)

            If Res IsNot Nothing Then
                If Res.Abort Then
                    LogWarning("Device synchronization/creation aborted by timeout or by the user.", Res, "")
                    Exit Sub
                End If
            End If
        Catch ex As Exception
            LogError("Exception (Error) in Device Synchronization/Creation, Step 2(A): " & ex.Message, Res, "")
            Exit Sub
        End Try

        Try
            'Check the Node-Manufacturer data to detect if this is a Z-Wave.Me FIRMWARE 
            Devices_03_Manufacturer(False, NoQueue, SyncScanType, Res)  'check if this mfg is part of any wraper scenario
            'This allows us to get non-version 1 CC from the device and get those details.

            If Res IsNot Nothing Then
                If Res.Abort Then
                    LogWarning("Device synchronization/creation aborted by timeout or by the user.", Res, "")
                    Exit Sub
                End If
            End If
        Catch ex As Exception
            LogError("Exception (Error) in Device Synchronization/Creation, Step 3B: " & ex.Message, Res, "")
            Exit Sub
        End Try

        'this function checks all commmand classes on each device step 4
        Try
            ' Security and the second manufacturer pass (called with True) run only when
            ' CTRL_IsSecondaryOrInclusion is False. Otherwise control goes straight from the first
            ' manufacturer pass to root creation.
            If ZWMain.CTRL_IsSecondaryOrInclusion = False Then
                Devices_04_XDS_Security(NoQueue, SyncScanType, Res)
                Devices_03_Manufacturer(True, NoQueue, SyncScanType, Res)
                If Res IsNot Nothing Then
                    If Res.Abort Then
                        LogWarning("Device synchronization/creation aborted by timeout or by the user.", Res, "")
                        Exit Sub
                    End If
                End If
            End If
        Catch ex As Exception
            LogError("Exception (Error) in Device Synchronization/Creation, Step 4: " & ex.Message, Res, "")
            Exit Sub
        End Try


        Try
            'Finally Create the root node after scanning through everything else
            'So we can add all channels
            Devices_10_CreateRootDevice(NoQueue, SyncScanType, Res)
            ' The save flag is set as soon as root creation returns without an exception, even if
            ' Res is marked aborted during that step.
            gSaveConfigPending = True
            If Res IsNot Nothing Then
                If Res.Abort Then
                    LogWarning("Device synchronization/creation aborted by timeout or by the user.", Res, "")
                    Exit Sub
                End If
            End If
        Catch ex As Exception
            LogError("Exception (Error) in Device Synchronization/Creation, Step 10: " & ex.Message, Res, "")
            Exit Sub
        End Try

        ' Reached only when no step threw an exception and no abort was seen.
        LogInfo("Device sync complete.", Nothing, "")

    End Sub
    ''' <summary>
    ''' Processes each entry in colDevicesCreate by index. It skips entries by scan type and flags,
    ''' queries version and multi-channel data, fetches wake-up settings, and then creates children
    ''' either through the multi-instance or multi-channel helpers, the multi-class helper, or the
    ''' single-class path. Every outcome that stops a node sets StopCreate and continues. An abort
    ''' exits the whole sub, so the association pass at the end then never runs.
    ''' </summary>
    Private Sub Devices_06_XDS_NodeClassFeatures(ByVal NoQueue As Boolean, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, ByRef Res As ControllerFunction)
        If colDevicesCreate Is Nothing Then Exit Sub
        If colDevicesCreate.Count < 1 Then Exit Sub

        Dim tmpArr As String = ""
        ' MICheck and thm_slist are created once and cleared at the start of each node, so no
        ' entries carry over from the previous node.
        Dim MICheck As New SortedList
        Dim DidMulti As Boolean = False
        Dim imgList As Zensys.ZWave.CommandClasses.Types()
        Dim thm_slist As New SortedList
        Dim zd_root As clsZWaveDataV3dot0

        Dim zwct As Zensys.ZWave.CommandClasses.Types
        Dim d As clsDevicesInfo
        Dim ii As Integer
        Dim zwa As ZWaveAPI
        Dim ts As String
        Dim cnt As Integer


        Util.LogDebug("Devices_06_NodeClassFeatures", Nothing, "")

        Try
            'Scan through Individual Devices for the CC's in use
            For ii = 0 To colDevicesCreate.Count - 1
                Try
                    ' A failed read is turned into Nothing, and that entry is skipped.
                    d = colDevicesCreate(ii)
                Catch ex As Exception
                    d = Nothing
                End Try


                If d Is Nothing Then Continue For

                ' A wake-up sync is queued for found, non-listening nodes with class 132 before
                ' any skip test runs. These nodes therefore get one even on Light or From_Import
                ' scans, which stop processing on the next lines.
                If d.NotListening AndAlso d.Found AndAlso d.FoundDevice IsNot Nothing Then
                    If d.FoundDevice.ZWRoot.CheckClass(132) Then
                        Devices_80_QueueWakeUpSync(d.FoundDevice)
                    End If
                End If

                ' Found entries are processed further only on other scan types, such as Full.
                ' StopCreate and NotListening entries are always skipped from here on.
                If d.Found And SyncScanType = ZW_ConstantsEnums.SyncType.Light Then Continue For

                If d.Found And SyncScanType = ZW_ConstantsEnums.SyncType.From_Import Then Continue For

                If d.StopCreate Then Continue For
                If d.NotListening Then Continue For

                ' An exception anywhere in this per-node block is logged as a warning, and the
                ' loop still falls through to the write-back and the next node.
                Try
                    If MICheck Is Nothing Then
                        MICheck = New SortedList
                    Else
                        MICheck.Clear()
                    End If

                    DidMulti = False

                    imgList = Nothing
                    If thm_slist Is Nothing Then
                        thm_slist = New SortedList
                    Else
                        thm_slist.Clear()
                    End If

                    zd_root = Nothing


                    zwct = 0


                    'Scan through this NodeClassFeatures by looking at command classes directly from notes_classes or from nodes_classes_secure
                    imgList = Devices_06_NodeClassFeatures_GetClasses(d, Res)

                    ' exit if error or abort
                    If Res IsNot Nothing Then
                        ' Exit Sub leaves the loop and also skips the association pass after it.
                        If Res.Abort Then
                            LogWarning("Z-Wave Sync, Node-Class-Features was aborted early by the user.", Res, "")
                            Exit Sub
                        End If
                    End If

                    If Res IsNot Nothing Then
                        If Not Res.Abort Then
                            Res.OperationTime = Date.Now
                        End If
                    End If

                    Dim CCVersion_MULTI_INSTANCE As Byte


                    'Grab VERSION-CC-Version
                    If d.CheckClass(122) Then
                        'Get all the information from the Network

                        'VERSION Command Class
                        zwa = Globals.DM.GetNodeIF(d.Node_ID, MyNetwork.HomeID)
                        If zwa IsNot Nothing Then
                            CCVersion_MULTI_INSTANCE = zwa.App.VERSION_VERSION_COMMAND_CLASS_GET(d.Node_ID, 122, False)
                        End If
                    End If
                    ' On non-Full scans, a node already in Instance mode keeps that mode and no
                    ' queries are made. Otherwise the node must have plain or secure classes
                    ' flagged in MyNetwork and a non-empty class list.
                    If d.CheckClass(96) Then
                        'MULTI-CHANNEL 
                        If d.ZWRoot IsNot Nothing AndAlso d.Multi_Channel = ZW_ConstantsEnums.Multi_Channel_Status.Instance AndAlso (SyncScanType <> ZW_ConstantsEnums.SyncType.Full) Then
                            'SIMILAR section is in Devices_02_Classes above
                        Else
                            If MyNetwork() IsNot Nothing AndAlso (MyNetwork.Classes_Present(d.Node_ID) Or MyNetwork.Secure_Classes_Present(d.Node_ID)) Then
                                'ADD CHILDREN
                                'Based on Class - Degine what Device Types will be.
                                'Grab Arguments / Settings etc and add devices

                                If imgList IsNot Nothing Then
                                    'Scan through IMAGE CLASS LIST and Add and Channels or Instances for Multi Channel etc.

                                    'Scan the NODE-MULTI_INSTANCE details from the LIVE NODE
                                    If IsHSM100WithoutCCVersion(d) Then
                                        'THis model CC version is not returning version 1 or 2
                                        d.Multi_Channel = ZW_ConstantsEnums.Multi_Channel_Status.Instance
                                        ' For this special model the mode is forced to Instance
                                        ' without a version query. The mode is stored both on d
                                        ' and in MyNetwork.Multi_Channel.
                                        MyNetwork.Multi_Channel(d.Node_ID) = d.Multi_Channel
                                        Try
                                            colDevicesCreate(ii) = d
                                        Catch ex As Exception

                                        End Try

                                        ' A False result marks the node StopCreate. The entry is
                                        ' written back before Continue For, because the write-back
                                        ' at the end of the loop body is skipped.
                                        Dim rval2 As Boolean = Devices_06_XDS_NodeClassFeatures_Multi_INSTANCE(ii, imgList, DidMulti, NoQueue, SyncScanType, Res)
                                        If rval2 = False Then
                                            d.StopCreate = True
                                            Try
                                                colDevicesCreate(ii) = d
                                            Catch ex As Exception

                                            End Try
                                            Util.LogDebug("Error getting multi-instance or multi-channel information from node " & d.Node_ID.ToString, Nothing, "")
                                            LogWarning("An error (A) was reported attempting to get multi-channel or multi-instance information from node " & d.Node_ID.ToString, Res, "")
                                            Continue For
                                        End If
                                    Else
                                        'grab the MULTI_INSTANCE version from the node itself by version command class
                                        Dim vers As Byte = 0
                                        ' Any exception during the version query maps to &HFF,
                                        ' which the next test treats as no response.
                                        Try
                                            zwa = Globals.DM.GetNodeIF(d.Node_ID, MyNetwork.HomeID)
                                            vers = zwa.App.VERSION_VERSION_COMMAND_CLASS_GET(d.Node_ID, 96, False)
                                        Catch ex As Exception
                                            vers = &HFF
                                        End Try
                                        If vers = &HFF Then
                                            d.StopCreate = True
                                            Try
                                                colDevicesCreate(ii) = d
                                            Catch ex As Exception

                                            End Try
                                            Util.LogDebug("Node " & d.Node_ID.ToString & " did not respond to a request for the Command Class Version for MULTI_INSTANCE/MULTI_CHANNEL", Nothing, "")
                                            LogWarning("Node " & d.Node_ID.ToString & " did not respond to a request for the Command Class Version for MULTI_INSTANCE/MULTI_CHANNEL", Res, "")
                                            Continue For
                                        End If

                                        ' A version above 1 selects Channel mode, and 0 or 1
                                        ' selects Instance mode. For example, a reply of 2 uses
                                        ' the multi-channel helper, while 1 uses the
                                        ' multi-instance helper.
                                        Dim rval2 As Boolean = vers > 1
                                        ' Util.IIf(rval2, True, False) gives the same value as
                                        ' rval2.
                                        If Util.IIf(rval2, True, False) Then
                                            'MULTI_CHANNEL &H35
                                            Try
                                                d.Multi_Channel = ZW_ConstantsEnums.Multi_Channel_Status.Channel
                                                MyNetwork.Multi_Channel(d.Node_ID) = d.Multi_Channel
                                            Catch ex As Exception

                                            End Try
                                            ' The chosen helper's Boolean result replaces rval2,
                                            ' so the failure test below checks creation success
                                            ' rather than the version comparison.
                                            rval2 = Devices_06_XDS_NodeClassFeatures_Multi_CHANNEL(ii, imgList, DidMulti, NoQueue, SyncScanType, Res)
                                        Else
                                            'MULTI_INSTANCE &H60
                                            Try
                                                d.Multi_Channel = ZW_ConstantsEnums.Multi_Channel_Status.Instance
                                                MyNetwork.Multi_Channel(d.Node_ID) = d.Multi_Channel
                                            Catch ex As Exception

                                            End Try
                                            rval2 = Devices_06_XDS_NodeClassFeatures_Multi_INSTANCE(ii, imgList, DidMulti, NoQueue, SyncScanType, Res)
                                        End If

                                        ' Failure from either helper is handled the same way: mark
                                        ' StopCreate, write back, log, and move to the next node.
                                        If rval2 = False Then
                                            d.StopCreate = True
                                            Try
                                                colDevicesCreate(ii) = d
                                            Catch ex As Exception

                                            End Try
                                            Util.LogDebug("Error getting multi-instance or multi-channel information from node " & d.Node_ID.ToString, Nothing, "")
                                            LogWarning("An error (B) was reported attempting to get multi-channel or multi-instance information from node " & d.Node_ID.ToString, Res, "")
                                            Continue For
                                        End If
                                    End If

                                End If
                            End If
                        End If
                    End If


                    If Res IsNot Nothing Then
                        If Res.Abort Then
                            LogWarning("Z-Wave Sync, Node-Class-Features was aborted early by the user.", Res, "")
                            Exit Sub
                        End If
                    End If

                    If Res IsNot Nothing Then
                        If Not Res.Abort Then
                            Res.OperationTime = Date.Now
                        End If
                    End If

                    ' Every Continue For in this loop jumps past the write-back at the end of the
                    ' loop body. That is why each branch that changes d and then continues stores
                    ' it into colDevicesCreate first. This branch creates children only for
                    ' classes 70 and 128, then skips the wake-up, DidMulti and class-count steps
                    ' for the node.
                    If d.ZWRoot.GenericType = 8 Then
                        'Thermostat
                        If IsDanfossRadiator(d) Then
                            ' this needs to use a try catch statement to catch other unsupported CC's per device
                            'All Danfoss Root entries should have theese 2 classes 70/128     
                            'Danfoss Devices need work arounds
                            'for broken devices - this includes identifying if an LC-13 has a specific firmware version
                            'that works properly, and we have to create more IF SECTIONS
                            ts = "xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx"
                            ' The lines of x characters frame each child creation in the debug
                            ' log.
                            LogDebug(ts, Nothing, "")
                            ts = "  Creating child device for Danfoss node " & d.Node_ID.ToString & " of class COMMAND_CLASS_CLIMATE_CONTROL_SCHEDULE"
                            LogDebug(ts, Nothing, "")
                            ts = "xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx"
                            LogDebug(ts, Nothing, "")

                            ' The final argument is passed as -1 in every call to this creation
                            ' helper in this method.
                            Devices_06_NodeClassFeatures_ClassUtil_Main(ii, 70, NoQueue, SyncScanType, Res, -1)
                            ts = "xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx"
                            LogDebug(ts, Nothing, "")


                            ts = "  Creating child device for Danfoss node " & d.Node_ID.ToString & " of class COMMAND_CLASS_BATTERY"
                            LogDebug(ts, Nothing, "")
                            ts = "xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx"
                            LogDebug(ts, Nothing, "")


                            Devices_06_NodeClassFeatures_ClassUtil_Main(ii, 128, NoQueue, SyncScanType, Res, -1)
                            Continue For

                        End If

                    End If

                    If Res IsNot Nothing Then
                        If Res.Abort Then
                            LogWarning("Z-Wave Sync, Node-Class-Features was aborted early by the user.", Res, "")
                            Exit Sub
                        End If
                    End If

                    If Res IsNot Nothing Then
                        If Not Res.Abort Then
                            Res.OperationTime = Date.Now
                        End If
                    End If


                    ' Wake-up data is fetched again only when it is not yet valid or the scan is
                    ' Full.
                    If d.CheckClass(132) Then
                        'Get all the information from the Network
                        If d.WakeUp_Support.ValidData = True And Not (SyncScanType = ZW_ConstantsEnums.SyncType.Full) Then
                            'Continue - this sincance should already have the wakeup class
                        Else
                            'Scan Note Details
                            Try
                                'WAKE-UP Command Class
                                Dim strWake As New ZW_ConstantsEnums.strWakeUp_Supported
                                zwa = Globals.DM.GetNodeIF(d.Node_ID, MyNetwork.HomeID)


                                ' Forcing version 0 for this model sends it down the interval-only
                                ' path below.
                                If IsHSM100WithoutCCVersion(d) Then
                                    'This specific model returns 0 for interval time even if you use the right command
                                    'This model only supports version 1
                                    strWake.Version = 0  'reports this version data is -missing
                                Else
                                    strWake.Version = zwa.App.VERSION_VERSION_COMMAND_CLASS_GET(d.Node_ID, 132, False)
                                End If

                                ' Versions above 1 use the capabilities request, which fills
                                ' strWake in place. The result is stored only when that call
                                ' reports success, and failure stops the node.
                                If strWake.Version > 1 Then
                                    'One Channel
                                    If zwa.App.WAKE_UP_WAKE_UP_INTERVAL_CAPABILITIES_GET(d.Node_ID, strWake, NoQueue) Then
                                        'results un ststWake
                                        LogInfo("Node " & d.Node_ID.ToString & " supports the Wake-Up Command Class Version 2 - Capabilities were retrieved successfully.", Res, "")
                                        d.WakeUp_Support = strWake 'enter into instance of node

                                        Try
                                            colDevicesCreate(ii) = d
                                        Catch ex As Exception

                                        End Try


                                    Else
                                        'No Support - Change Startus of this device and make it stop processing
                                        d.StopCreate = True
                                        Try
                                            colDevicesCreate(ii) = d
                                        Catch ex As Exception

                                        End Try

                                        LogError("Node " & d.Node_ID.ToString & " did not provide Wake-Up Command Class information - it will not be processed further.", Res, "")
                                        Continue For
                                    End If
                                Else
                                    'One Channel
                                    zwa = Globals.DM.GetNodeIF(d.Node_ID, MyNetwork.HomeID)
                                    ' A negative interval means the request failed. Otherwise the
                                    ' version is recorded as 1 whatever was reported. For example,
                                    ' an interval of 3600 gives Version 1, Interval_Time 3600 and
                                    ' ValidData True.
                                    Dim WAKE_UP_WAKE_UP_INTERVAL_GETCALL As Integer = zwa.App.WAKE_UP_WAKE_UP_INTERVAL_GET(d.Node_ID, NoQueue)

                                    If WAKE_UP_WAKE_UP_INTERVAL_GETCALL < 0 Then
                                        'No Support - Change Startus of this device and make it stop processing
                                        d.StopCreate = True
                                        Try
                                            colDevicesCreate(ii) = d
                                        Catch ex As Exception

                                        End Try
                                        LogError("Node " & d.Node_ID.ToString & " did not provide Wake-Up Command Class information - it will not be processed further.", Res, "")
                                        Continue For
                                    Else
                                        strWake.Version = 1
                                        strWake.Interval_Time = WAKE_UP_WAKE_UP_INTERVAL_GETCALL

                                        strWake.ValidData = True
                                        d.WakeUp_Support = strWake
                                    End If
                                End If
                            Catch ex As Exception
                                ' An exception in any wake-up query stops further processing of
                                ' this node.
                                d.StopCreate = True
                                LogError("Node " & d.Node_ID.ToString & " did not provide Wake-Up Command Class information - it will not be processed further.", Res, "")
                                Continue For
                            End Try

                        End If
                    End If

                    If Res IsNot Nothing Then
                        If Not Res.Abort Then
                            Res.OperationTime = Date.Now
                        End If
                    End If


                    ' DidMulti is only changed by the multi-instance and multi-channel calls
                    ' above. When it is set, the class-count creation below is skipped for this
                    ' node.
                    If DidMulti Then
                        Try
                            colDevicesCreate(ii) = d
                        Catch ex As Exception

                        End Try
                        Continue For
                    End If
                    ' More than one class goes to the multi-class helper with imgList and MICheck.
                    ' Exactly one class takes the single-class path below, and zero skips the
                    ' node.
                    cnt = Me.Count_Device_Command_Classes(d)
                    If cnt = 0 Then Continue For 'this should never happen 
                    If cnt > 1 Then
                        Devices_06_XDS_NodeClassFeatures_Util_NonMulti(ii, imgList, MICheck, NoQueue, SyncScanType, Res)
                    Else 'SINGLE CLASS
                        zwct = Me.Get_Single_Device_Command_Class(d)
                        ' For generic types 1 and 2, a lone class 239 is replaced by 33 when
                        ' MyNetwork is missing or shows no classes for the node. In every other
                        ' case 239 stays, and no child is created for the node.
                        If zwct = 239 Then
                            If d.ZWRoot.GenericType = 1 Or d.ZWRoot.GenericType = 2 Then
                                If MyNetwork() Is Nothing OrElse Not MyNetwork.Classes_Present(d.Node_ID) Then
                                    zwct = 33 '&H21
                                End If
                            End If
                        End If

                        If Not zwct = 239 Then
                            ' The five-argument indexer reads the record for this class.
                            ' CommandClass is filled in when it is still 0 and then stored back.
                            zd_root = d(zwct, -1, -1, -1, -1)

                            If zd_root.CommandClass = 0 Then zd_root.CommandClass = zwct
                            d(zwct, -1, -1, -1, -1) = zd_root

                            ' For this model the version is fixed at 0 and marked as fetched, so
                            ' it is never queried.
                            If IsHSM100WithoutCCVersion(d) Then
                                zd_root.GotCCVersion = True
                                zd_root.CommandClass_Version = 0
                                d(zd_root.CommandClass, -1, -1, -1, -1) = zd_root
                            Else
                                'Grab CC VERSION 
                                If zd_root.CommandClass > 0 Then

                                    ' The version is queried only once per record. A reply of 255
                                    ' is stored as the version but leaves GotCCVersion False, so a
                                    ' later sync asks again.
                                    If zd_root.CommandClass_Version < 1 And zd_root.GotCCVersion = False Then

                                        zwa = Globals.DM.GetNodeIF(d.Node_ID, MyNetwork.HomeID)
                                        Dim vers As Byte = zwa.App.VERSION_VERSION_COMMAND_CLASS_GET(d.Node_ID, zd_root.CommandClass, False)

                                        If vers <> 255 Then zd_root.GotCCVersion = True
                                        zd_root.CommandClass_Version = vers

                                        Try
                                            ' The network-wide version cache is updated on a
                                            ' best-effort basis; a failure here does not stop
                                            ' child creation.
                                            zwa.MyNetwork.CCVersion(d.Node_ID, zd_root.CommandClass) = vers
                                        Catch ex As Exception

                                        End Try
                                        d(zd_root.CommandClass, -1, -1, -1, -1) = zd_root
                                    End If

                                End If
                            End If

                            Util.LogDebug("xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx", Nothing, "")
                            Util.LogDebug("  Creating Non-MultiInstance (E) child device of node " & d.Node_ID.ToString & " of class " & zwct.ToString, Nothing, "")

                            Util.LogDebug("xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx", Nothing, "")


                            ' Class 118 on manufacturer 139 gets no child device, and the node is
                            ' left without the final write-back.
                            If zwct = 118 AndAlso d.Manufacturer_ID = 139 Then
                                Continue For
                            End If
                            Devices_06_NodeClassFeatures_ClassUtil_Main(ii, zwct, NoQueue, SyncScanType, Res, -1)

                        End If
                    End If
                Catch ex As Exception
                    ' The message includes the Util.Erl() value along with the node and the last
                    ' class chosen.
                    Util.LogWarning("Exception processing Class Features (" & Util.Erl().ToString & ") for node " & d.Node_ID.ToString & ", Class=" & zwct.ToString & ":=" & ex.Message, Res, "")
                End Try

                If Res IsNot Nothing Then
                    If Not Res.Abort Then
                        Res.OperationTime = Date.Now
                    End If
                End If

                'changed to value copy instead of ref copy
                Try
                    ' Every node that reaches the end of the loop body is stored back at its
                    ' index, including nodes whose processing threw inside the inner Try.
                    colDevicesCreate(ii) = d
                Catch ex As Exception

                End Try

            Next
            ' Runs once after all entries, and only if the loop finished without an abort or an
            ' outer exception.
            Devices_05_XDS_AdditionalDetails_Util_Association(0, SyncScanType, Res, NoQueue)


            Exit Sub
        Catch ex As Exception
            LogError("Exception processing Class Features: " & ex.Message, Res, "")
            Exit Sub
        End Try
    End Sub

#End Region

End Class

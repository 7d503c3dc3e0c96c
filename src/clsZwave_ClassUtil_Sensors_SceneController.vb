' Builds the child command-class entries that let one Z-Wave node become several devices, one per
' scene button, binary sensor type, multilevel sensor type or alarm type. Each routine takes the
' parent record from colDevicesCreate by CDIndex and stops early if Res.Abort is set. It then
' queries the node through the node interface from Globals.DM where needed, adds or clears
' ChildClass/ChildClassButton entries keyed by command class, instance, type, subtype and scale,
' and stores the parent back at the same index. For multilevel sensors of version 5 and above, the
' sensor routine asks for the supported types and calls the multilevel utility once per type. On
' syncs other than Full, cached data and existing devices let some steps skip their queries, and
' errors are logged rather than raised.
Option Strict Off
Option Explicit On

Imports Scheduler
Imports HomeSeerAPI

Imports ZW_ConstantsEnums
Imports Zensys.ZWave

Imports ZWave_Element
Imports System.Text
Imports System.Environment
Partial Friend Class clsZwave
    Inherits Object

    ' *************************************************************************************************************
    ' ****                                                                                                     ****
    ' ****                  CONTROLLER INITIATED PROTOCOL LAYER COMMANDS                                       ****
    ' ****               These may occur as a point in an scan OR asynchronouly to the scan                    ****
    ' ****               They only result in device creation in colDevicesScaned array                         ****
    ' ****                                                                                                     ****
    ' *************************************************************************************************************

#Region "   Controller Initiated Protocol Layer Commands"

    ' *************************************************************************************************************
    ' ****                                                                                                     ****
    ' ****                  CONTROLLER PROTOCOL LAYER COMMANDS                                                 ****
    ' ****               These may occur as a point in an scan OR asynchronouly to the scan                    ****
    ' ****               They only result in device creation in colDevicesScaned array                         ****
    ' ****                                                                                                     ****
    ' *************************************************************************************************************

#Region "   Controller Protocol Layer Commands"

#End Region

    ' *************************************************************************************************************
    ' ****                                                                                                     ****
    ' ****                  NEEDS BETTER CLASSIFICATION OF CCS BY CLASS                                        ****
    ' ****                                                                                                     ****
    ' *************************************************************************************************************

#Region "   Needs better classification by Class"

#Region "   ROUTING RULES"

    ' *************************************************************************************************************
    ' ****                                                                                                     ****
    ' ****                  SUPPORTING FUNCTIONS FOR THIRD PARTY DEVICES                                       ****
    ' ****                                                                                                     ****
    ' *************************************************************************************************************

    Private Sub Devices_06_XDS_NodeClassFeatures_ClassUtil_SCENE_CONTROLLER_CONF(
                               ByVal CDIndex As Integer,
                               ByRef CI As clsZWaveDataV3dot0,
                               ByVal ccType As CommandClasses.Types,
                               ByRef vByte As Byte,
                               ByRef NoQueue As Boolean,
                               ByRef Instance As Integer,
                               ByVal SyncScanType As ZW_ConstantsEnums.SyncType,
                               ByRef Res As ControllerFunction
                               )

        ' Creates one button entry per scene button under this command class and instance, and
        ' registers association groups 1..N on the parent. CI is ByRef, so the caller is left
        ' holding the last button's entry.
        Dim dvChild As clsZWaveDevice
        Dim dvParent As clsDevicesInfo = Nothing

        ' Any failure of the lookup, such as an index outside the collection, becomes Nothing, and
        ' the routine then returns without logging.
        Try
            dvParent = colDevicesCreate.Item(CDIndex)
        Catch EX As Exception
            dvParent = Nothing
        End Try

        If dvParent Is Nothing Then
            Exit Sub
        End If

        ' A caller that has set Abort on Res stops the work before anything is logged or changed.
        If Not Res Is Nothing Then
            If Res.Abort Then Exit Sub
        End If

        Dim DebugStr As String
        DebugStr = "Devices_06_NodeClassFeatures_ClassUtil_SCENE_CONTROLLER_CONF"
        Util.LogDebug(DebugStr)

        Try

            'If this is an update, and the groups are configured... then don't run this again.
            If SyncScanType <> ZW_ConstantsEnums.SyncType.Full Then
                If dvParent.Got_Assoc_Group_Limits Then
                    If Not dvParent.Associations Is Nothing Then
                        If dvParent.Associations.Num_Ass_Groups_Reported > 0 Then
                            ' A skip needs all four conditions: group limits received, an
                            ' association object, a positive group count and more than three child
                            ' classes. A Full sync always rebuilds.
                            If dvParent.ChildClassesCount > 3 Then
                                Exit Sub   'already created a bunch of endpoints, so this has already been done.
                            End If
                        End If
                    End If
                End If
            End If

            ' The count is chosen in order. The reported group count is used when limits were
            ' received and it is positive; otherwise Highest_Ass_Group is used; a Cooper scene
            ' controller is then forced to 5. For example, reported 0 and highest 4 gives 4
            ' buttons, but a Cooper device gets 5 either way.
            Dim SupportsNumButtons As Integer = 0

            If dvParent.Got_Assoc_Group_Limits And dvParent.Associations.Num_Ass_Groups_Reported > 0 Then
                SupportsNumButtons = dvParent.Associations.Num_Ass_Groups_Reported
                Util.LogDebug("Association groups for node " & dvParent.Node_ID.ToString & " is set to " & SupportsNumButtons.ToString & " from the groups count.")
            Else
                SupportsNumButtons = dvParent.Associations.Highest_Ass_Group
                Util.LogDebug("Association groups for node " & dvParent.Node_ID.ToString & " is set to " & SupportsNumButtons.ToString & " from the MAX groups count.")
            End If

            If IsCooperSceneController(dvParent) Then
                SupportsNumButtons = 5
                Util.LogDebug("Association groups for node " & dvParent.Node_ID.ToString & " is set to " & SupportsNumButtons.ToString & " from the COOPER manufacturer information.")
            End If

            ' Clears the entry at button index 0, so only the numbered buttons 1..N remain for
            ' this class and instance.
            dvParent.ChildClassButton(ccType, Instance, 0) = Nothing

            Util.LogInfo("Node " & dvParent.Node_ID.ToString & " supports " & SupportsNumButtons.ToString & " scene buttons.", Res)

            ' The loop counter is a Byte starting at 1, so a count of 0 runs no iterations and
            ' leaves the associations untouched. A count of 3 builds buttons 1, 2 and 3.
            For AssByte As Byte = 1 To SupportsNumButtons

                ' A device that already exists for this node and button number donates its ZWData,
                ' so its settings carry over. Otherwise the parent's own entry for that button is
                ' used.
                dvChild = Find_Associated_Button_Device(dvParent.Node_ID, AssByte)
                If Not dvChild Is Nothing Then
                    CI = dvChild.ZWData
                Else
                    CI = dvParent.ChildClassButton(ccType, Instance, AssByte)
                End If

                CI.Scene_Button = AssByte
                CI.CommandClass = ccType
                ' A version byte of 255 means the version is unknown, so any version already on
                ' the entry is kept.
                If Not vByte = 255 Then CI.CommandClass_Version = vByte

                If AssByte = 1 AndAlso Not dvParent.Associations Is Nothing Then
                    If Not dvParent.Associations.AssGroupList Is Nothing Then
                        ' On the first button, a group list of exactly one entry is kept; any other
                        ' list, including no list, is cleared before the buttons' groups are added.
                        If dvParent.Associations.AssGroupList.Count = 1 Then

                        Else
                            dvParent.Associations.ClearAll()
                        End If
                    Else
                        dvParent.Associations.ClearAll()
                    End If
                End If

                ' The reported group count is set to the number of buttons being built.
                dvParent.Associations.Num_Ass_Groups_Reported = SupportsNumButtons

                ' Each pass adds its own group number, so after the loop groups 1..N are
                ' registered. For example, 5 buttons give groups 1 to 5.
                dvParent.Associations.AddGroup(AssByte)

                ' Every button entry is flagged with CCBasic.
                CI.CCBasic = True

                ' The filled entry is written back under the same command class, instance and
                ' button number it was read from.
                dvParent.ChildClassButton(ccType, Instance, AssByte) = CI

            Next

            ' The parent is stored back at its original index; a failure here is ignored on
            ' purpose so the routine still ends normally.
            Try
                colDevicesCreate.Item(CDIndex) = dvParent
            Catch EX As Exception

            End Try

        Catch EXC As Exception

            ' Exceptions from anywhere in the button build are logged here and not rethrown, so
            ' the scan goes on with the next class.
            DebugStr = "Exception in Class SubDevice Creation for CC-SCENE_CONTROLLER_CONF: " & EXC.Message
            Util.LogError(DebugStr)
        End Try

    End Sub

#Region "       Scan Utilities - #48 Sensors"
    ''' <summary>
    ''' Builds sensor child entries for three command classes: binary sensor, multilevel sensor and
    ''' alarm sensor. The choice of path depends on the version byte vByte, where 0 or 255 means the
    ''' version is not known. Queries are sent to the node and wait for the reply. Priority is
    ''' passed on to the binary and multilevel GETs.
    ''' </summary>
    Private Sub Devices_06_XDS_NodeClassFeatures_ClassUtil_SENSOR(
                               ByVal CDIndex As Integer,
                               ByRef CI As clsZWaveDataV3dot0,
                               ByVal ccType As CommandClasses.Types,
                               ByRef vByte As Byte,
                               ByRef Priority As Boolean,
                               ByRef Instance As Integer,
                               ByVal SyncScanType As ZW_ConstantsEnums.SyncType,
                               ByRef Res As ControllerFunction
                               )

        Dim cmdOut() As Byte
        Dim dvParent As clsDevicesInfo = Nothing
        Dim myNodeIF As ZWaveAPI = Nothing


        Try
            dvParent = colDevicesCreate.Item(CDIndex)
        Catch EX As Exception
            dvParent = Nothing
        End Try

        If dvParent Is Nothing Then
            Exit Sub
        End If

        ' Abort is checked after the parent lookup, so a missing parent exits before Abort is
        ' read.
        If Not Res Is Nothing Then
            If Res.Abort Then Exit Sub
        End If

        Dim DebugStr As String
        DebugStr = "Devices_06_NodeClassFeatures_ClassUtil_SENSOR"
        Util.LogDebug(DebugStr)

        Try

            ' The incoming CI is tagged with the command class before any branch, so even paths
            ' that create no children leave it labelled.
            CI.CommandClass = ccType

            ' vByte is a Byte, so the first test only passes when it is 0. In that case a non-zero
            ' version already stored on CI replaces it, and the version checks below use that
            ' stored version.
            If vByte < 1 AndAlso vByte < 255 AndAlso CI.CommandClass_Version > 0 Then
                vByte = CI.CommandClass_Version
            End If

            Select Case ccType
                Case CommandClasses.Types.COMMAND_CLASS_SENSOR_BINARY    '&H30S 'Hex 30 = Dec 48
                    ' With a version of 255 the binary-sensor branch does nothing at all.
                    If vByte < 255 Then
                        CI.CommandClass_Version = vByte
                        ' Only version 2 asks the node which binary sensor types it supports; any
                        ' other known version stores CI under its current keys.
                        If vByte = 2 Then
                            Dim SupportedSensors() As ZW_ConstantsEnums.SENSOR_BINARY_SENSOR_TYPE = Nothing

                            'could be creating a multiple version of the ZDD data...
                            Dim SupportsByte() As Byte = Nothing
                            Dim SensorList As String = ""
                            cmdOut = Nothing

                            Try
                                ' The node interface is looked up per call from the node ID and
                                ' the network's home ID.
                                myNodeIF = Globals.DM.GetNodeIF(dvParent.Node_ID, MyNetwork.HomeID)

                                cmdOut = myNodeIF.App.SENSOR_BINARY_SUPPORTED_GET_SENSOR(dvParent.Node_ID, ZW_ConstantsEnums.eWaitOrNot.Wait, Instance, Priority)

                                If Not cmdOut Is Nothing Then
                                    ' The reply must be at least 3 bytes, with the binary sensor
                                    ' class first and command 4 (supported sensor report) second.
                                    ' Any other reply is ignored without a log line.
                                    If cmdOut.Length > 2 Then
                                        If cmdOut(0) = CommandClasses.Types.COMMAND_CLASS_SENSOR_BINARY AndAlso
                                            cmdOut(1) = 4 Then

                                            ' The handler fills SupportedSensors and sets
                                            ' CI.Support_Byte; only a True result leads to entries
                                            ' being made.
                                            If myNodeIF.App.Handle_SENSOR_BINARY_SUPPORTED_SENSOR_REPORT(cmdOut, CI, SupportedSensors) Then

                                                ' First bit is 1=>0xFE, so the ZDD data (for the first device) must be set to 0xFE
                                                ' Each subsequent bit has to have a separate (duplicate) entry in the ZDD table, each with the bit set to 1.

                                                SupportsByte = CI.Support_Byte
                                                ' cnt tells the first reported type apart from the
                                                ' rest. The first reuses the caller's CI, and every
                                                ' later type gets its own child entry keyed by its
                                                ' type.
                                                Dim cnt As Integer = 0
                                                For Each sType As ZW_ConstantsEnums.SENSOR_BINARY_SENSOR_TYPE In SupportedSensors

                                                    If String.IsNullOrEmpty(SensorList.Trim) Then
                                                        SensorList = "Supported Sensors: " & sType.ToString.Replace("_", " ")
                                                    Else
                                                        SensorList &= ", " & sType.ToString.Replace("_", " ")
                                                    End If

                                                    ' For types A, B and C, the incoming CI becomes type
                                                    ' A, and new entries are made at (class, instance,
                                                    ' B, 0, 0) and (class, instance, C, 0, 0). All three
                                                    ' share the same Support_Byte.
                                                    If (cnt > 0) Then

                                                        CI = dvParent.ChildClass(ccType, Instance, CByte(sType), 0, 0)

                                                        CI.Support_Byte = SupportsByte
                                                        CI.ccs_Type = CByte(sType)
                                                        CI.CommandClass_Version = vByte
                                                        CI.CommandClass_Instance = Instance
                                                        CI.CommandClass = ccType

                                                        dvParent.ChildClass(ccType, Instance, CByte(sType), 0, 0) = CI

                                                    Else

                                                        CI.Support_Byte = SupportsByte
                                                        CI.ccs_Type = CByte(sType)
                                                        CI.CommandClass_Version = vByte
                                                        CI.CommandClass_Instance = Instance
                                                        CI.CommandClass = ccType

                                                    End If

                                                    cnt = cnt + 1

                                                Next

                                            End If

                                            ' This is logged whenever the reply header matched,
                                            ' even if the handler returned False; SensorList is
                                            ' then empty.
                                            Util.LogInfo("Node " & dvParent.Node_ID.ToString & " is a V2 Binary Sensor. " & SensorList, Res)

                                        End If

                                    End If
                                End If

                            Catch Exception As Exception
                                ' A failure during the version 2 query is logged with the node ID,
                                ' and the shared write-back at the end still runs.
                                Util.LogError("Exception processing binary sensor (V2) information for node " & dvParent.Node_ID.ToString & ":=" & Exception.Message, Res)
                            End Try

                        Else
                            'set anyway...
                            dvParent.ChildClass(ccType, Instance, CI.ccs_Type, CI.ccs_SubType, CI.ccs_Scale) = CI
                        End If
                    End If

                Case CommandClasses.Types.COMMAND_CLASS_SENSOR_MULTILEVEL    '&H31S   'Hex 31 = Dec 49
                    Dim SScaleTXT As String = ""
                    Dim Svalue As Double
                    Dim SScale As Byte
                    Dim SType As ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type

                    ' An unknown version (0 or 255) is probed with a plain reading request. A
                    ' report that parses shows the node speaks at least version 1.
                    If vByte < 1 Or vByte = 255 Then
                        'Find the sensor version(s) on the device and setup the child devices...
                        cmdOut = Nothing

                        Try
                            myNodeIF = Globals.DM.GetNodeIF(dvParent.Node_ID, MyNetwork.HomeID)

                            ' The request frame is built from the unknown version byte and CI's
                            ' current type and scale.
                            cmdOut = myNodeIF.App.SENSOR_MULTILEVEL_SENSOR_MULTILEVEL_GET(dvParent.Node_ID, ZW_ConstantsEnums.eWaitOrNot.Wait, Instance, ZWApplication.SENSOR_MULTILEVEL_SENSOR_MULTILEVEL_GET_Frame(vByte, CI.ccs_Type, CI.ccs_Scale), Priority)
                        Catch EX As Exception
                            Dim DebugS As String = "Exception creating Sensor Multilevel child device of node " & dvParent.Node_ID.ToString & ": " & EX.Message
                            Util.LogError(DebugS)
                        End Try


                        ' This fix-up runs before parsing. cmdOut may still be Nothing here if the
                        ' request threw.
                        If IsHSM100(dvParent) Then
                            ZWave_Utils.Fix_Bad_3_dot_5_HSM100(cmdOut)
                        End If

                        '31 05 01 3F 01 08
                        If ZWave_Utils.Handle_Sensor_Multilevel_Report(cmdOut, Svalue, SScale, SScaleTXT, SType) Then
                            'valid return, so at least one sensor is supported

                            vByte = 1
                            ' A parsed report sets both the local version and CI's version to 1,
                            ' which sends the code into the version 1–4 path below.
                            CI.CommandClass_Version = vByte

                            ' A scale that was set earlier is kept; only an unset scale is taken
                            ' from the report.
                            If Not (CI.ScaleSet) Then
                                CI.ScaleSet = True
                                CI.ccs_Scale = SScale
                            End If

                            'set anyway...
                            dvParent.ChildClass(ccType, Instance, CI.ccs_Type, CI.ccs_SubType, CI.ccs_Scale) = CI
                        End If

                    End If

                    If vByte < 1 Or vByte = 255 Then
                        ' A still-unknown version is assumed to be 1 for manufacturer ID 16. Every
                        ' other manufacturer loses the entry and leaves the Select.
                        If dvParent.Manufacturer_ID = 16 Then
                            'This manufacturer was not setting the version, so setting version to 1 here
                            vByte = 1
                        Else
                            Util.LogWarning("Node " & dvParent.Node_ID.ToString & " Multilevel Sensor Command Class Version was not received - the child device MAY NOT be configured properly.", Res)
                            dvParent.ChildClass(ccType, Instance, CI.ccs_Type, CI.ccs_SubType, CI.ccs_Scale) = Nothing
                            ' Exit Select jumps to the shared write-back near the end of the
                            ' method, so the cleared entry is saved.
                            Exit Select
                        End If
                    End If

                    ' Versions 1 to 4 learn the sensor type and scale from a live reading, not
                    ' from a supported-types query.
                    If vByte > 0 And vByte < 5 Then
                        'GET CURRENT MULTILEVEL SENSOR READING and get the correct sensor 'type'
                        'and make a new instance of the CI (don't affect the default CI), and
                        'create the corret CI in the correct spot (new type/subtype/scale), then
                        'add the correct child object for that TYPE /SubType/Scale
                        cmdOut = Nothing
                        Try
                            myNodeIF = Globals.DM.GetNodeIF(dvParent.Node_ID, MyNetwork.HomeID)

                            cmdOut = myNodeIF.App.SENSOR_MULTILEVEL_SENSOR_MULTILEVEL_GET(dvParent.Node_ID, ZW_ConstantsEnums.eWaitOrNot.Wait, Instance, ZWApplication.SENSOR_MULTILEVEL_SENSOR_MULTILEVEL_GET_Frame(vByte, CI.ccs_Type, CI.ccs_Scale), Priority)

                            'databytes = "ERROR"
                            If Not (cmdOut Is Nothing) Then
                                ' A 5-byte reply that reads as the ASCII text ERROR marks a failed
                                ' request. The generic (-1, -1, -1) entry is removed and CI's type
                                ' is reset to 0.
                                If (cmdOut.Length = 5) Then
                                    If System.Text.ASCIIEncoding.ASCII.GetString(cmdOut) = "ERROR" Then
                                        Util.LogWarning("Node " & dvParent.Node_ID.ToString & ", EndPoint=" & Instance.ToString & " Multilevel Sensor Report was not received (B) - the child device will NOT be configured properly.", Res)
                                        dvParent.ChildClass(ccType, Instance, -1, -1, -1) = Nothing
                                        CI.ccs_Type = 0
                                        Exit Select
                                    End If
                                End If
                            End If
                        Catch EXC As Exception
                            ' A request that throws is only logged; parsing below then decides
                            ' whether an entry is kept.
                            Util.LogError("Exception creating Sensor Multilevel child device of Node " & dvParent.Node_ID.ToString & ": " & EXC.Message, Res)
                        End Try

                        '--- INSERT HACK FOR 3.5 LGECO SENSOR ---
                        If IsHSM100(dvParent) Then
                            '31 05 0A 12 16 01 30 01 5E 7C 00
                            'Change to
                            'Setting for scale 2 from A to 18
                            '31 05 18 12 30 00 5E 7C 00

                            ZWave_Utils.Fix_Bad_3_dot_5_HSM100(cmdOut)
                        End If

                        ' The entry is moved to the reported keys. For example, a CI at type 0,
                        ' scale 0 and a report of type 1, scale 2 removes the (0, subtype, 0)
                        ' entry and fills the one at (1, subtype, 2).
                        If ZWave_Utils.Handle_Sensor_Multilevel_Report(cmdOut, Svalue, SScale, SScaleTXT, SType) Then
                            'valid return, so at least one sensor is supported

                            'fix the CI..
                            dvParent.ChildClass(ccType, Instance, CI.ccs_Type, CI.ccs_SubType, CI.ccs_Scale) = Nothing
                            ' The entry at the reported type and scale becomes the new CI, so the
                            ' caller's ByRef CI now points at it.
                            CI = dvParent.ChildClass(ccType, Instance, CType(SType, Integer), CI.ccs_SubType, CType(SScale, Integer))
                            CI.CommandClass = ccType
                            CI.CommandClass_Version = vByte
                            CI.CommandClass_Instance = Instance
                            CI.ccs_Type = CType(SType, Byte)
                            CI.ccs_Scale = SScale
                            CI.ScaleSet = True
                            CI.ScaleText = SScaleTXT

                            'set anyway...
                            dvParent.ChildClass(ccType, Instance, CI.ccs_Type, CI.ccs_SubType, CI.ccs_Scale) = CI

                        Else
                            ' An unparseable reply removes the generic entry and resets CI's type
                            ' to 0, the same way as the ERROR case.
                            Util.LogWarning("Node " & dvParent.Node_ID.ToString & ", EndPoint=" & Instance.ToString & " Multilevel Sensor Report was not formatted properly (C) - the child device will NOT be configured properly.", Res)
                            dvParent.ChildClass(ccType, Instance, -1, -1, -1) = Nothing
                            CI.ccs_Type = 0

                        End If

                        'This is a version 1 device - end the function here

                    ElseIf vByte > 4 AndAlso vByte <> 255 Then

                        'Do MultiLevel Sensor type version greater than 4 - discover the Multilevel Sensors supported and process for each one
                        Dim SensorTypes As ZW_Multilevel_Sensor_Type()
                        ' A type list cached on the parent by an earlier pass is reused, so the
                        ' supported-types query is sent only once per parent.
                        If dvParent.Sensor_Multilevel_Types IsNot Nothing AndAlso dvParent.Sensor_Multilevel_Types.Length > 0 Then

                            SensorTypes = dvParent.Sensor_Multilevel_Types

                        Else

                            'On a COMMAND_CLASS_SENSOR_MULTILEVEL version 1-4 device, we read the
                            'sensor type and than get the reading in that type and put the CI there
                            'In version 5, Types and readings are one command and
                            'have to be gotten separately so we get the supported types first
                            cmdOut = Nothing
                            Try
                                myNodeIF = Globals.DM.GetNodeIF(dvParent.Node_ID, MyNetwork.HomeID)

                                ' Version 5 and above report readings per type, so the supported
                                ' types have to be asked for first.
                                cmdOut = myNodeIF.App.SENSOR_MULTILEVEL_SENSOR_MULTILEVEL_SUPPORTED_GET_SENSOR(dvParent.Node_ID, Instance)
                            Catch Exception As Exception
                                Util.LogError("Exception creating Sensor Multilevel child device of node " & dvParent.Node_ID.ToString & ", GET for supported sensor types failed: " & Exception.Message, Res)
                                dvParent.ChildClass(ccType, Instance, -1, -1, -1) = Nothing
                                Try
                                    colDevicesCreate.Item(CDIndex) = dvParent
                                Catch EX As Exception

                                End Try
                                ' Each early exit in this branch stores the parent itself, because
                                ' Exit Sub bypasses the shared write-back at the end.
                                Exit Sub
                            End Try

                            If cmdOut IsNot Nothing Then
                                If (cmdOut.Length = 5) Then
                                    ' The same 5-character ERROR reply check as for readings,
                                    ' decoded here with the system default encoding.
                                    If System.Text.Encoding.Default.GetString(cmdOut) = "ERROR" Then
                                        Util.LogError("Exception creating Sensor Multilevel child device of node " & dvParent.Node_ID.ToString & ", GET for supported sensor types indicated failure.", Res)
                                        dvParent.ChildClass(ccType, Instance, -1, -1, -1) = Nothing
                                        Try
                                            colDevicesCreate.Item(CDIndex) = dvParent
                                        Catch EX As Exception

                                        End Try
                                        Exit Sub
                                    End If
                                End If
                            End If

                            ' The parser turns the supported-types reply into an array. A Nothing
                            ' array or an empty array is each treated as a failure below.
                            SensorTypes = ZWApplication.Handle_SensorMultilevel_Supported_Report(cmdOut)

                            If SensorTypes Is Nothing Then
                                Util.LogError("Exception creating Sensor Multilevel child device of node " & dvParent.Node_ID.ToString & ", GET for supported sensor types failed (NOTHING)", Res)
                                dvParent.ChildClass(ccType, Instance, -1, -1, -1) = Nothing
                                Try
                                    colDevicesCreate.Item(CDIndex) = dvParent
                                Catch EX As Exception

                                End Try
                                Exit Sub
                            End If

                            If SensorTypes.Length < 1 Then
                                Util.LogError("Exception creating Sensor Multilevel child device of of node " & dvParent.Node_ID.ToString & ", GET for supported sensor types failed (LENGTH)", Res)
                                dvParent.ChildClass(ccType, Instance, -1, -1, -1) = Nothing
                                Try
                                    colDevicesCreate.Item(CDIndex) = dvParent
                                Catch EX As Exception

                                End Try
                                Exit Sub
                            End If

                            ' The list is cached on the parent and stored at once, so later calls
                            ' can take the cached branch.
                            dvParent.Sensor_Multilevel_Types = SensorTypes
                            Try
                                colDevicesCreate.Item(CDIndex) = dvParent
                            Catch EX As Exception

                            End Try

                        End If

                        ' Each type is handed to the utility with the same ByRef CI, so afterwards
                        ' CI holds the entry for the last type that was processed.
                        For Each Sensor As ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type In SensorTypes

                            ' Types not defined in the enum are skipped here; the utility makes
                            ' the same check itself.
                            If Not System.Enum.IsDefined(GetType(ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type), Sensor) Then
                                GoTo SkipToNextSensor
                            End If

                            Devices_06_XDS_NodeClassFeatures_ClassUtil_SENSOR_MULTILEVEL_Util(CDIndex, CI, Sensor, vByte, Priority, SyncScanType, Res, Instance)

SkipToNextSensor:

                        Next

                    End If

                Case CommandClasses.Types.COMMAND_CLASS_SENSOR_ALARM   '&H9C 'Hex 9C = Dec 156
                    Dim SensorAlarmTypes As ZW_SENSOR_ALARM_TYPES()

                    ' The cached alarm types are used unless the sync is Full or the cache is
                    ' Nothing or empty; in those cases the node is asked.
                    If Not (dvParent.Sensor_Alarm_Types Is Nothing) AndAlso
                        Not (dvParent.Sensor_Alarm_Types.Length < 1) AndAlso
                        SyncScanType <> ZW_ConstantsEnums.SyncType.Full Then

                        SensorAlarmTypes = dvParent.Sensor_Alarm_Types
                    Else

                        ' This query has no inner Try, so a failure goes to the outer Catch and no
                        ' alarm entries are made.
                        myNodeIF = Globals.DM.GetNodeIF(dvParent.Node_ID, MyNetwork.HomeID)
                        cmdOut = myNodeIF.App.SENSOR_ALARM_SENSOR_ALARM_SUPPORTED_GET(dvParent.Node_ID, Instance)
                        SensorAlarmTypes = ZWave_Utils.Handle_SensorAlarm_Supported_Report(cmdOut)

                    End If


                    If Not (SensorAlarmTypes Is Nothing) Then
                        'something supported returned, so proceed and create a bunch of child devices...
                        If SensorAlarmTypes.Length > 0 Then
                            Dim tempStr As String = ""
                            Dim aDev As clsZWaveDevice = Nothing

                            tempStr = "Alarm Sensor Node " & dvParent.Node_ID.ToString & " Supports " & SensorAlarmTypes.Length.ToString & " Alarm Types: "
                            ' One entry per reported alarm type, keyed by type with subtype and
                            ' scale -1. The log line lists every type in order.
                            For i As Integer = 0 To SensorAlarmTypes.Length - 1
                                tempStr = tempStr & SensorAlarmTypes(i).ToString & " "
                                Try
                                    aDev = Nothing
                                    Try
                                        ' An existing device for this node, class, instance and
                                        ' alarm type donates its ZWData; a failed lookup counts as
                                        ' not found.
                                        aDev = Find_Associated_Device_by_ccType_Type(dvParent.Node_ID, ccType, Instance, CType(SensorAlarmTypes(i), Byte))
                                    Catch EX As Exception
                                        aDev = Nothing
                                    End Try

                                    If aDev Is Nothing Then
                                        CI = dvParent.ChildClass(ccType, Instance, CType(SensorAlarmTypes(i), Byte), -1, -1)

                                        ' Version 255 leaves the stored version unchanged, in both
                                        ' the new-entry and reused-entry cases.
                                        If Not vByte = 255 Then CI.CommandClass_Version = vByte
                                    Else
                                        CI = aDev.ZWData
                                        If Not vByte = 255 Then CI.CommandClass_Version = vByte
                                    End If

                                    ' The entry is stored under CI's own keys. For a reused device
                                    ' those come from its ZWData, not from the -1 defaults.
                                    dvParent.ChildClass(ccType, Instance, CI.ccs_Type, CI.ccs_SubType, CI.ccs_Scale) = CI

                                Catch EX As Exception
                                    ' Errors are caught per type, so one bad alarm type does not
                                    ' stop the others from being created.
                                    DebugStr = "Exception creating Sensor Alarm device for sensor type " & SensorAlarmTypes(i).ToString & ": " & EX.Message
                                    Util.LogError(DebugStr)
                                    DebugStr = "Exception creating Sensor Alarm device (Node=" & dvParent.Node_ID.ToString & ") for sensor type " & SensorAlarmTypes(i).ToString & ": " & EX.Message
                                    Util.LogDebug(DebugStr)
                                End Try
                            Next

                            Util.LogInfo(tempStr, Res)
                        End If
                    End If
            End Select

            ' Shared write-back for every Select path that did not exit early; a failure here is
            ' ignored.
            Try
                colDevicesCreate.Item(CDIndex) = dvParent
            Catch EX As Exception

            End Try

        Catch EXC As Exception
            DebugStr = "Exception in Class SubDevice Creation for CC-(SENSOR): " & EXC.Message
            Util.LogError(DebugStr)

        End Try

    End Sub

    ''' <summary>
    ''' Makes or refreshes one multilevel sensor entry for a single sensor type. It validates that
    ''' type's supported-scale reply and leaves the entry at (type, -1, -1) with scale 0. A CCVer of
    ''' 255 means the version is unknown and is never written.
    ''' </summary>
    Friend Sub Devices_06_XDS_NodeClassFeatures_ClassUtil_SENSOR_MULTILEVEL_Util( ' - Scan Dev Create 001.6.XDS.60-31 - For Root and EP Device only
                                                                   ByVal CDIndex As Integer,
                                                                   ByRef CI As clsZWaveDataV3dot0,
                                                                   ByVal SensorType As ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type,
                                                                   ByVal CCVer As Byte,
                                                                   ByVal NoQueue As Boolean,
                                                                   ByVal SyncScanType As ZW_ConstantsEnums.SyncType,
                                                                   ByRef Res As ControllerFunction,
                                                                   Optional ByVal Instance As Integer = -1
                                                                   )

        'NOTE: The parent device passed to this function MUST already have the type and subtype defined in the CI.

        Dim cmdOut() As Byte

        Dim dvParent As clsDevicesInfo = Nothing

        Dim myNodeIF_API As ZWaveAPI = Nothing


        Try
            dvParent = colDevicesCreate.Item(CDIndex)
        Catch EX As Exception
            dvParent = Nothing
        End Try


        ' Abort is checked before the parent is checked for Nothing, so an aborted call exits
        ' quietly either way.
        If Not Res Is Nothing Then
            If Res.Abort Then Exit Sub
        End If

        Dim DebugStr As String
        DebugStr = "Devices_06_NodeClassFeatures_ClassUtil_SENSOR_MULTILEVEL_Util"
        Util.LogDebug(DebugStr)

        myNodeIF_API = Nothing

        Try

            If dvParent Is Nothing Then
                DebugStr = "ERROR: UtilChild_SensorMultilevel_Util called with a NOTHING dvParent"
                Util.LogDebug(DebugStr)
                Exit Sub
            End If


            ' A type that is not defined in the enum is rejected before any query is sent.
            If Not System.Enum.IsDefined(GetType(ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type), SensorType) Then
                DebugStr = "ERROR: UtilChild_SensorMultilevel_Util called with an UNDEFINED Sensor Type=" & SensorType.ToString
                Util.LogDebug(DebugStr)
                Exit Sub
            End If

            Dim dev As clsZWaveDevice = Nothing

            Try

                ' Looks for a device that already exists for this node, the multilevel class, the
                ' instance and the sensor type; a failed lookup counts as not found.
                dev = Find_Associated_Device_by_ccType_Type(dvParent.Node_ID, CommandClasses.Types.COMMAND_CLASS_SENSOR_MULTILEVEL, Instance, CType(SensorType, Integer))

            Catch Exception As Exception
                dev = Nothing
            End Try

            ' An existing device's data replaces CI. The generic (-1, -1, -1) entry is dropped and
            ' the data is stored under (type, -1, that device's scale).
            If dev IsNot Nothing AndAlso dev.ZWData IsNot Nothing Then

                CI = dev.ZWData
                dvParent.ChildClass(CommandClasses.Types.COMMAND_CLASS_SENSOR_MULTILEVEL, Instance, -1, -1, -1) = Nothing
                dvParent.ChildClass(CommandClasses.Types.COMMAND_CLASS_SENSOR_MULTILEVEL, Instance, CInt(SensorType), -1, CInt(CI.ccs_Scale)) = CI

                ' For an existing device, the version is filled only when it is still 0 and CCVer
                ' is known.
                If (CI.CommandClass_Version = 0) And Not (CCVer = 255) Then
                    CI.CommandClass_Version = CCVer
                End If

                ' On any sync other than Full, an existing device ends the work here with no scale
                ' query.
                If Not (SyncScanType = ZW_ConstantsEnums.SyncType.Full) Then
                    Try
                        colDevicesCreate.Item(CDIndex) = dvParent
                    Catch Exception As Exception

                    End Try
                    Exit Sub
                End If
            Else
                ' Without an existing device, the generic entry and the entry at this type and
                ' CI's scale are cleared, and the cleared key is then read back as the CI.
                dvParent.ChildClass(CommandClasses.Types.COMMAND_CLASS_SENSOR_MULTILEVEL, Instance, -1, -1, -1) = Nothing
                dvParent.ChildClass(CommandClasses.Types.COMMAND_CLASS_SENSOR_MULTILEVEL, Instance, CInt(SensorType), -1, CInt(CI.ccs_Scale)) = Nothing
                CI = dvParent.ChildClass(CommandClasses.Types.COMMAND_CLASS_SENSOR_MULTILEVEL, Instance, CInt(SensorType), -1, CInt(CI.ccs_Scale))

            End If

            ' A known CCVer overrides the version on the CI from either path above.
            If Not (CCVer = 255) Then
                CI.CommandClass_Version = CCVer
            End If

            cmdOut = Nothing

            'Now get the supported scale
            Try
                myNodeIF_API = Globals.DM.GetNodeIF(dvParent.Node_ID, MyNetwork.HomeID)

                ' Asks the node for the scales supported by this one sensor type.
                cmdOut = myNodeIF_API.App.SENSOR_MULTILEVEL_SENSOR_MULTILEVEL_SUPPORTED_GET_SCALE(dvParent.Node_ID, System.Convert.ToByte(SensorType), Instance)
            Catch Exception As Exception
                cmdOut = Nothing
            End Try

            ' Four failure cases, A to D: no reply, a reply under 4 bytes, the ERROR text, and a
            ' header that does not match. Each removes the CI entry, stores the parent and exits.
            If cmdOut Is Nothing Then
                Util.LogError("Failed to get the supported scale for sensor type " & SensorType.ToString & _
                              " of new child device for node " & dvParent.Node_ID.ToString & _
                              ". Error A", Res)
                dvParent.ChildClass(CommandClasses.Types.COMMAND_CLASS_SENSOR_MULTILEVEL, Instance, CI.ccs_Type, CI.ccs_SubType, CI.ccs_Scale) = Nothing
                Try
                    colDevicesCreate.Item(CDIndex) = dvParent
                Catch EX As Exception

                End Try
                Exit Sub
            ElseIf cmdOut.Length < 4 Then
                Util.LogError("Failed to get the supported scale for sensor type " & SensorType.ToString & _
                              " of new child device for node " & dvParent.Node_ID.ToString & _
                              ". Error B", Res)
                dvParent.ChildClass(CommandClasses.Types.COMMAND_CLASS_SENSOR_MULTILEVEL, Instance, CI.ccs_Type, CI.ccs_SubType, CI.ccs_Scale) = Nothing
                Try
                    colDevicesCreate.Item(CDIndex) = dvParent
                Catch EX As Exception

                End Try
                Exit Sub
            Else
                If cmdOut.Length = 5 AndAlso System.Text.Encoding.Default.GetString(cmdOut) = "ERROR" Then
                    Util.LogError("Failed to get the supported scale for sensor type " & SensorType.ToString & _
                                  " of new child device for node " & dvParent.Node_ID.ToString & _
                                  ". Error C", Res)
                    dvParent.ChildClass(CommandClasses.Types.COMMAND_CLASS_SENSOR_MULTILEVEL, Instance, CI.ccs_Type, CI.ccs_SubType, CI.ccs_Scale) = Nothing
                    Try
                        colDevicesCreate.Item(CDIndex) = dvParent
                    Catch EX As Exception

                    End Try
                    Exit Sub
                Else
                    ' The reply header must be the multilevel class, command 6 (supported scale
                    ' report) and the requested type; otherwise error D.
                    If Not (cmdOut(0) = CommandClasses.Types.COMMAND_CLASS_SENSOR_MULTILEVEL AndAlso cmdOut(1) = 6 AndAlso cmdOut(2) = System.Convert.ToByte(SensorType)) Then
                        Util.LogError("Failed to get the supported scale for sensor type " & SensorType.ToString & _
                                      " of new child device for node " & dvParent.Node_ID.ToString & _
                                      ". Error D", Res)
                        dvParent.ChildClass(CommandClasses.Types.COMMAND_CLASS_SENSOR_MULTILEVEL, Instance, CI.ccs_Type, CI.ccs_SubType, CI.ccs_Scale) = Nothing
                        Try
                            colDevicesCreate.Item(CDIndex) = dvParent
                        Catch EX As Exception

                        End Try
                        Exit Sub
                    End If
                End If
            End If

            'so OK now have cmdout(3) as the bitmask...
            'Stuff it into the current ZDD data....
            'for the current ZDD data...
            dvParent.ChildClass(CommandClasses.Types.COMMAND_CLASS_SENSOR_MULTILEVEL, Instance, CI.ccs_Type, CI.ccs_SubType, CI.ccs_Scale) = Nothing
            ' Clears four keys for this type: the CI's exact keys, this type with CI's subtype and
            ' scale, and the (type, -1, -1) form for both CI's old type and the requested one.
            ' This leaves only one entry to recreate.
            dvParent.ChildClass(CommandClasses.Types.COMMAND_CLASS_SENSOR_MULTILEVEL, Instance, CInt(SensorType), CI.ccs_SubType, CI.ccs_Scale) = Nothing
            dvParent.ChildClass(CommandClasses.Types.COMMAND_CLASS_SENSOR_MULTILEVEL, Instance, CInt(CI.ccs_Type), -1, -1) = Nothing
            dvParent.ChildClass(CommandClasses.Types.COMMAND_CLASS_SENSOR_MULTILEVEL, Instance, CInt(SensorType), -1, -1) = Nothing

            ' The entry is rebuilt at (type, -1, -1). The validated scale reply is not applied, so
            ' the entry ends with scale 0 and ScaleSet False.
            CI = dvParent.ChildClass(CommandClasses.Types.COMMAND_CLASS_SENSOR_MULTILEVEL, Instance, CInt(SensorType), -1, -1)

            CI.CommandClass = CommandClasses.Types.COMMAND_CLASS_SENSOR_MULTILEVEL
            CI.CommandClass_Instance = Instance
            If Not (CCVer = 255) Then
                CI.CommandClass_Version = CCVer
            End If

            CI.ccs_Type = CType(SensorType, Byte)
            CI.ccs_SubType = 0
            CI.ccs_Scale = 0
            CI.ScaleSet = False

            ' Stored under the type just assigned, which equals SensorType, with subtype and scale
            ' keys -1.
            dvParent.ChildClass(CommandClasses.Types.COMMAND_CLASS_SENSOR_MULTILEVEL, Instance, CI.ccs_Type, -1, -1) = CI
            Try
                colDevicesCreate.Item(CDIndex) = dvParent
            Catch EX As Exception

            End Try

        Catch EXC As Exception

            ' A parent of Nothing exits earlier inside this Try, so dvParent can be used safely in
            ' the error message.
            Util.LogError("Exception in UtilChild_SensorMultilevel_Util for node " & dvParent.Node_ID.ToString & ": " & EXC.Message, Res)
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Returns the index of the first element equal to Type, or -1 if there is none or the array is
    ''' empty. For example, Type 5 in {3, 5, 5} gives 1, and Type 9 gives -1.
    ''' </summary>
    Private Function FindSensorIndex(ByVal Type As Integer, ByVal Sensors() As Integer) As Integer
        Dim i As Integer

        i = -1
        For j As Integer = 0 To Sensors.Length - 1
            If Sensors(j) = Type Then i = j : Exit For
        Next

        Return i
    End Function

#End Region

#End Region

#End Region

End Class

' Fills in manufacturer, version, Z-Wave Plus and security details for each pending entry in
' colDevicesCreate during a device sync. Devices_03_Manufacturer walks the list and, for each node
' it keeps, calls Devices_03_XDS_Manufacturer_Util and then
' Devices_05_XDS_AdditionalDetails_Util_Version. Devices_04_XDS_Security negotiates the security
' scheme and then waits for the node's secure class list. Every routine reads an entry by index,
' changes it and writes it back to colDevicesCreate, so a caller must re-read the entry after a
' utility call. Per-node network arrays (Classes_Supported, Secure_Classes_Present,
' Classes_Supported_Secure) are shared with the Z-Wave API layer, and StopCreate marks entries
' that later steps skip.
Option Strict Off
Option Explicit On

Imports System.Diagnostics
Imports Scheduler
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Web.Configuration

Imports HomeSeerAPI

Imports Zensys.ZWave
Imports Zensys.ZWave.CommandClasses
Imports Zensys.ZWave.Devices

Imports System.Xml.Serialization
Imports ZWaveLib
Imports System.Data.Common
Imports Zensys.ZWave.SerialAPI
Imports System.Collections.Generic

Partial Friend Class clsZwave



#Region "Sync Devices: Syncing the devices in to Homeseer"

#Region "PreLoad Missing Devices"



#End Region
#Region "Security Class Information"

    ''' <summary>
    ''' Queries a node's Version command class and stores the reply in the entry's Node_Version_Info
    ''' and FirmwareVersionString. Returns False only when the index gives no entry or an exception
    ''' occurs; a node that does not answer still returns True with the stored info unchanged.
    ''' CDIndex must index colDevicesCreate, and the entry is written back before returning. Res,
    ''' SyncScanType and NoQueue are accepted but only Res is used, for error logging.
    ''' </summary>
    Friend Function Devices_05_XDS_AdditionalDetails_Util_Version(ByVal CDIndex As Integer, ByRef Res As ControllerFunction, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByVal NoQueue As Boolean = False) As Boolean
        Dim CDItem As clsDevicesInfo = Nothing
        Dim Zwave As ZWaveAPI = Nothing
        Dim Result As Boolean

        LogDebug("Devices_05_AdditionalDetails_Util_Version")

        Try

#Region "Load something"

            'Get the specific device
            Try
                ' A bad index raises here and is treated the same as an empty slot.
                CDItem = colDevicesCreate.Item(CDIndex)
            Catch ex As Exception
                CDItem = Nothing
            End Try

            'Is the device nothing?
            If CDItem Is Nothing Then
                Return False
            End If

#End Region

            '###################### Proceed with loading the information ######################

            Dim ApiFor500 As Boolean = False
            ' Manufacturer ID 59 turns on the ApiFor500 flag, which is passed to the version query
            ' further down.
            If CDItem.Manufacturer_ID = 59 Then
                ApiFor500 = True
            End If

            ' The node interface is looked up by node ID and the home ID of the current network.
            Zwave = DM.GetNodeIF(CDItem.Node_ID, MyNetwork().HomeID)

            'Get the Version command class version
            Dim Version_Class_Support As Byte = Zwave.App.VERSION_VERSION_COMMAND_CLASS_GET(CDItem.Node_ID, Types.Version, False)
            ' A reply of 255 is treated as no usable answer, so the network's stored Version class
            ' version is only overwritten by a real value.
            If Version_Class_Support <> 255 Then
                Zwave.MyNetwork().CCVersion(CDItem.Node_ID, Types.Version) = Version_Class_Support
            End If

            Dim _ZWaveVersionInfo As Class_NoObfuscation.ZWaveVersionInfo = Zwave.App.VERSION_VERSION_GET(CDItem.Node_ID, ApiFor500)

            ' A zero _ZWave field means no version report was parsed; the entry keeps its old
            ' version info rather than being blanked.
            If _ZWaveVersionInfo._ZWave <> 0 Then
                'Update the version information
                CDItem.Node_Version_Info = New Class_NoObfuscation.ZWaveVersionInfo
                CDItem.Node_Version_Info._ZWave = _ZWaveVersionInfo._ZWave
                CDItem.Node_Version_Info._LibType = _ZWaveVersionInfo._LibType
                CDItem.Node_Version_Info._Hardware = _ZWaveVersionInfo._Hardware
                CDItem.Node_Version_Info._App = _ZWaveVersionInfo._App
                CDItem.Node_Version_Info._AppString = _ZWaveVersionInfo._AppString
                ' When the report carries no application string, the numeric application version
                ' is used as text so the string field is never left empty.
                If CDItem.Node_Version_Info._AppString = "" Then
                    CDItem.Node_Version_Info._AppString = _ZWaveVersionInfo._App.ToString
                End If

                'Update the firmware version string
                CDItem.FirmwareVersionString = _ZWaveVersionInfo._App.ToString
            End If

            'Schlage special
            If _ZWaveVersionInfo._ZWave <> 0 Then
                ' For manufacturer 59, Schlage_Lock classifies the lock, and only the Version1
                ' result is handled here.
                If CDItem.Manufacturer_ID = 59 Then
                    Dim schlage_Type As ZW_ConstantsEnums.Schlage_Lock_Enum = ZW_ConstantsEnums.Schlage_Lock_Enum.Unknown
                    schlage_Type = Schlage_Lock(CDItem)
                    If schlage_Type = ZW_ConstantsEnums.Schlage_Lock_Enum.Version1 Then
                        'Schlage version 1 locks look like they support security
                        'They allow keyset to be sent in the clear but do not seem to work without the encrypted key exchange
                        'We force the supported frames
                        Dim Schlage_Secure As New List(Of Types)
                        ' These seven classes are written as the node's secure class list and
                        ' Secure_Classes_Present is set True, so Devices_04_XDS_Security finds
                        ' secure classes present and does not stop creating this node.
                        Schlage_Secure.Add(Types.Battery)
                        Schlage_Secure.Add(Types.Alarm)
                        Schlage_Secure.Add(Types.Door_Lock)
                        Schlage_Secure.Add(Types.User_Code)
                        Schlage_Secure.Add(Types.Configuration)
                        Schlage_Secure.Add(Types.Basic)
                        Schlage_Secure.Add(Types.Version)
                        ' The forced list is only stored when the interface has a network object;
                        ' the ZWRoot refresh below runs either way.
                        If Zwave.MyNetwork IsNot Nothing Then
                            Zwave.MyNetwork.Classes_Supported_Secure(CDItem.Node_ID) = Schlage_Secure.ToArray
                            Zwave.MyNetwork.Secure_Classes_Present(CDItem.Node_ID) = True
                        End If

                        'Update the root object
                        CDItem.ZWRoot = Zwave.LocalRoot(CDItem.Node_ID)


                    End If
                End If
            End If

            'Set the new device object
            colDevicesCreate.Item(CDIndex) = CDItem

            ' Reached whether or not the node answered, so True means only that no exception
            ' occurred.
            Result = True

        Catch ex As Exception
            ' Errors go to the log and Res; the caller sees only the False return.
            LogError("Exception getting the Version information for node " & CDItem.Node_ID.ToString & ": " & ex.Message, Res)
            Result = False
        End Try

        Return Result

    End Function


    ''' <summary>
    ''' Reads the node's Z-Wave Plus info into the entry's ZWPlusInfo and writes the entry back. An
    ''' entry that already holds valid Z-Wave Plus data is not queried again unless the sync is
    ''' Full. Returns False only on a missing entry or an exception.
    ''' </summary>
    Friend Function Devices_05_XDS_AdditionalDetails_Util_ZWavePlus(ByVal CDIndex As Integer, ByRef Res As ControllerFunction, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByVal NoQueue As Boolean = False) As Boolean
        Dim CDItem As clsDevicesInfo = Nothing
        Dim Zwave As ZWaveAPI = Nothing
        Dim Result As Boolean

        LogDebug("Devices_05_XDS_AdditionalDetails_Util_ZWavePlus")

        Try

#Region "Load something"

            'Get the specific device
            Try
                CDItem = colDevicesCreate.Item(CDIndex)
            Catch ex As Exception
                CDItem = Nothing
            End Try

            'Is the device nothing?
            If CDItem Is Nothing Then
                Return False
            End If

#End Region

            '###################### Proceed with loading the information ######################

            'Detect that device was already scanned.
            If CDItem.ZWPlusInfo.Populated_Valid AndAlso SyncScanType <> ZW_ConstantsEnums.SyncType.Full Then
                Return True
            End If

            ' ApiFor500 is set for manufacturer 59 here but is not passed to the Z-Wave Plus
            ' query.
            Dim ApiFor500 As Boolean = False
            If CDItem.Manufacturer_ID = 59 Then
                ApiFor500 = True
            End If

            Zwave = DM.GetNodeIF(CDItem.Node_ID, MyNetwork().HomeID)

            ' Whatever the query returns replaces ZWPlusInfo outright, including on a repeat Full
            ' sync.
            CDItem.ZWPlusInfo = Zwave.App.ZWAVEPLUS_INFO_GET(CDItem.Node_ID, -1)

            'Set the new device object
            colDevicesCreate.Item(CDIndex) = CDItem

            Result = True

        Catch ex As Exception
            LogError("Exception getting the Z-Wave Plus information for node " & CDItem.Node_ID.ToString & ": " & ex.Message, Res)
            Result = False
        End Try

        Return Result

    End Function

#End Region
#Region "Security Keys and NIF"

    ''' <summary>
    ''' Runs the security step for every pending entry that lists the Security command class. It
    ''' negotiates the scheme when nothing shows it was already done, then makes sure the network
    ''' holds the node's secure class list, polling for up to about five seconds. Any entry still
    ''' without secure classes at the end is marked StopCreate so later sync steps leave it out.
    ''' Entries are written back to colDevicesCreate as they change.
    ''' </summary>
    Friend Sub Devices_04_XDS_Security(ByVal NoQueue As Boolean, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, ByRef Res As ControllerFunction)


        ' No list, or an empty one, means there is nothing to secure.
        If colDevicesCreate Is Nothing Then
            Exit Sub
        End If
        If colDevicesCreate.Count < 1 Then
            Exit Sub
        End If

        Dim CDItem As clsDevicesInfo = Nothing
        Dim CDIndex As Integer
        Dim RetBool As Boolean
        Dim Zwave As ZWaveAPI


        If MyNetwork() Is Nothing Then
            Exit Sub
        End If

        For CDIndex = 0 To colDevicesCreate.Count - 1

#Region "Security Scheme"
            '#########################################################
            '##### Make sure doing security first to be safe!  #######
            '#########################################################
            Dim ZW_Device As clsZWaveDevice

            Try
                CDItem = colDevicesCreate.Item(CDIndex)
            Catch ex As Exception
                CDItem = Nothing
            End Try

            If CDItem Is Nothing Then
                Continue For
            End If
            ' An entry that was already found is only redone on a Full sync; other sync types keep
            ' the earlier result.
            If CDItem.Found Then
                'Ok, if this is a fresh load or full sync then we need to detect that this device already existed and was already loaded...
                If SyncScanType <> ZW_ConstantsEnums.SyncType.Full Then
                    Continue For
                End If
            End If
            If CDItem.StopCreate Then
                Continue For
            End If
            ' Non-listening nodes are skipped because this step needs the node to answer right
            ' away.
            If CDItem.NotListening Then
                Continue For
            End If

            If CDItem.CheckClass(Types.Security) = False Then
                Continue For
            End If

            If CDItem.ZWRoot IsNot Nothing Then
                ' A root whose generic type is a static controller is skipped.
                If CDItem.ZWRoot.GenericType = Zensys.ZWave.GenericDevices.Types.STATIC_CONTROLLER Then
                    Continue For
                End If
            End If

            'Prepare
            Zwave = Nothing
            RetBool = False

            'Negotiate security first!
            Try

                'Find root device
                ZW_Device = Nothing
                ' A lookup failure only means no root device is known, which sends the code to
                ' negotiate.
                Try
                    ZW_Device = Find_Root_Device_Using_ZWave_NodeID(CDItem.Node_ID)
                Catch ex As Exception
                    ZW_Device = Nothing
                End Try

                ' Negotiation is skipped if any of three sources already records it as done: the
                ' entry itself, the stored found device's root, or the root found by node ID.
                If CDItem.SecuritySchemeDone Then
                    RetBool = True
                ElseIf CDItem.Found AndAlso CDItem.FoundDevice IsNot Nothing AndAlso CDItem.FoundDevice.ZWRoot IsNot Nothing AndAlso CDItem.FoundDevice.ZWRoot.SecuritySchemeDone = True Then
                    RetBool = True
                ElseIf ZW_Device IsNot Nothing AndAlso ZW_Device.ZWRoot IsNot Nothing AndAlso ZW_Device.ZWRoot.SecuritySchemeDone Then
                    'We have already done this on another instance of the device... assume we are good to go!
                    RetBool = True
                Else
                    'Call the device setup
                    LogInfo("Negotiating or Verifying SECURITY SCHEME for node " & CDItem.Node_ID.ToString, Res)
                    ' Only this branch sends security traffic, and only when none of the three
                    ' done-flags above is set.
                    RetBool = Me.XDS_Security_Add_Node(CDItem.Node_ID)

                    If RetBool = True Then
                        'Save in the collection immediately as a precaution...
                        CDItem.SecuritySchemeDone = RetBool
                        ' Written back at once so a later failure in this pass cannot lose the
                        ' success.
                        colDevicesCreate.Item(CDIndex) = CDItem

                        ' A node that already exists also gets the flag on its stored root, which
                        ' is saved to the database so the next sync can skip negotiation.
                        If CDItem.Found AndAlso CDItem.FoundDevice IsNot Nothing AndAlso CDItem.FoundDevice.ZWRoot IsNot Nothing Then
                            'Update
                            CDItem.FoundDevice.ZWRoot.SecuritySchemeDone = True

                            'Ensure save
                            DoDBConfigItem(DBDoWhat.SaveZWDevice, CDItem.FoundDevice, CDItem.FoundDevice.dvRef)
                        End If

                    End If

                    If RetBool = True Then
                        LogInfo("Z-Wave Security Scheme and Key Exchange was successful for node " & CDItem.Node_ID.ToString & ", now waiting for the device to finish storing information before proceeding...", Res)
                        Util.LogDebug("Z-Wave Security Scheme and Key Exchange was successful for node " & CDItem.Node_ID.ToString & ", now waiting for the device to finish storing information before proceeding...")
                    End If
                End If

            Catch ex As Exception
                LogError("Exception in Security Scheme Key: " & ex.Message, Res)
                LogDebug("Exception in Security Scheme Key: " & ex.Message)
                ' A failed negotiation excludes the node from creation, and its secure class list
                ' is not fetched.
                CDItem.StopCreate = True
                colDevicesCreate.Item(CDIndex) = CDItem
                Continue For
            End Try
#End Region

            Dim SecurityClassesMissing As Boolean = False

            Zwave = DM.GetNodeIF(CDItem.Node_ID, MyNetwork().HomeID)

            ' Secure classes already present means the report arrived earlier, so no new request
            ' is sent.
            If MyNetwork().Secure_Classes_Present(CDItem.Node_ID) = False Then
                SecurityClassesMissing = True
            Else
                SecurityClassesMissing = False
            End If

            If SecurityClassesMissing Then
                'If secure classes are not present then re-get the information
                LogInfo("Getting SECURITY class information for node " & CDItem.Node_ID.ToString, Res)
                ' The request only starts the exchange; the report arrives on its own, which is
                ' why the loop below polls the network array.
                RetBool = Zwave.App.SECURITY_SECURITY_COMMANDS_SUPPORTED_GET(CDItem.Node_ID, -1)
                If RetBool = True Then
                    'Wait for up to N seconds for the class information report to come in
                    '50 was too short...
                    Dim OpTime As New Stopwatch
                    OpTime.Start()
                    If Zwave.MyNetwork IsNot Nothing Then
                        ' Polls every 100 ms and leaves as soon as the list shows up or more than
                        ' 4999 ms have passed, so there are about 50 checks at most.
                        Do
                            If Zwave.MyNetwork.Secure_Classes_Present(CDItem.Node_ID) = True Then Exit Do

                            DoWait(100)
                        Loop Until OpTime.ElapsedMilliseconds > 4999
                    End If
                End If
            End If

            ' This path is for manufacturer 59 nodes that still show no secure classes after the
            ' wait.
            If Zwave.MyNetwork.Secure_Classes_Present(CDItem.Node_ID) = False Then

                'Special for Schlage
                If CDItem.Manufacturer_ID = 59 Then
                    Try
                        If CDItem.CheckClass(Types.Version) = True Then
                            Dim _ZWaveVersionInfo As New Class_NoObfuscation.ZWaveVersionInfo

                            'Firstly, verify current information
                            _ZWaveVersionInfo.CopyFrom(CDItem.Node_Version_Info)
                            If _ZWaveVersionInfo._ZWave = 0 Then
                                _ZWaveVersionInfo.CopyFrom(Zwave.MyNetwork.ZWRoot(CDItem.Node_ID).Node_Version_Info)
                            End If

                            Dim ApiFor500 As Boolean = False
                            If CDItem.Manufacturer_ID = 59 Then
                                ApiFor500 = True
                            End If

                            If _ZWaveVersionInfo._ZWave = 0 Then
                                _ZWaveVersionInfo = Zwave.App.VERSION_VERSION_GET(CDItem.Node_ID, ApiFor500)
                            End If

                            ' The result is copied back into the entry even when it is still zero.
                            CDItem.Node_Version_Info.CopyFrom(_ZWaveVersionInfo)

                            If _ZWaveVersionInfo._ZWave <> 0 Then
                                'Schlage special
                                Dim schlage_Type As ZW_ConstantsEnums.Schlage_Lock_Enum = ZW_ConstantsEnums.Schlage_Lock_Enum.Unknown
                                schlage_Type = Schlage_Lock(CDItem)
                                ' Only a Version1 lock gets the forced seven-class secure list,
                                ' the same list used in
                                ' Devices_05_XDS_AdditionalDetails_Util_Version.
                                If schlage_Type = ZW_ConstantsEnums.Schlage_Lock_Enum.Version1 Then
                                    'Schlage version 1 locks look like they support security
                                    'They allow keyset to be sent in the clear but do not seem to work without the encrypted key exchange
                                    '  so we force these supported frames
                                    Dim Schlage_Secure As New List(Of Types)
                                    Schlage_Secure.Add(Types.Battery)
                                    Schlage_Secure.Add(Types.Alarm)
                                    Schlage_Secure.Add(Types.Door_Lock)
                                    Schlage_Secure.Add(Types.User_Code)
                                    Schlage_Secure.Add(Types.Configuration)
                                    Schlage_Secure.Add(Types.Basic)
                                    Schlage_Secure.Add(Types.Version)
                                    Zwave.MyNetwork.Classes_Supported_Secure(CDItem.Node_ID) = Schlage_Secure.ToArray
                                    Zwave.MyNetwork.Secure_Classes_Present(CDItem.Node_ID) = True

                                    'Update the root object
                                    CDItem.ZWRoot = Zwave.LocalRoot(CDItem.Node_ID)

                                End If
                            End If


                        End If
                    Catch ex As Exception
                    End Try
                End If
            End If

            ' SecuritySchemeDone is set to match whether secure classes are present, so a node
            ' that negotiated but never reported is marked not done.
            If Zwave.MyNetwork.Secure_Classes_Present(CDItem.Node_ID) Then
                CDItem.SecuritySchemeDone = True

                If CDItem.FoundDevice IsNot Nothing Then
                    ' The stored root's flag is only touched when the found device has ZWData set.
                    If CDItem.FoundDevice.ZWData IsNot Nothing Then
                        CDItem.FoundDevice.ZWRoot.SecuritySchemeDone = True
                    End If
                End If
            Else
                CDItem.SecuritySchemeDone = False

                If CDItem.FoundDevice IsNot Nothing Then
                    If CDItem.FoundDevice.ZWData IsNot Nothing Then
                        CDItem.FoundDevice.ZWRoot.SecuritySchemeDone = False
                    End If
                End If
            End If

            ' The operation time is refreshed after each node unless the run was aborted.
            If Not Res Is Nothing Then
                If Not Res.Abort Then
                    Res.OperationTime = DateTime.Now
                End If
            End If

            'All good... cannot proceed if this is not filled in.
            If Zwave.MyNetwork.Secure_Classes_Present(CDItem.Node_ID) = False Then
                LogError("Security class information is NOT present - cannot continue loading node " & CDItem.Node_ID.ToString, Res)
                CDItem.StopCreate = True
                colDevicesCreate.Item(CDIndex) = CDItem
            Else
                colDevicesCreate.Item(CDIndex) = CDItem
            End If
        Next

    End Sub


#End Region
#Region "Manufacturer"

    ''' <summary>
    ''' Fills in manufacturer and version details for pending entries whose SecurityDevice equals
    ''' Security, so each call handles only secure nodes or only non-secure ones. Found nodes can
    ''' reuse stored IDs instead of being queried, depending on the sync type. Errors inside the
    ''' loop end the whole pass and are logged to Res.
    ''' </summary>
    Friend Sub Devices_03_Manufacturer(ByVal Security As Boolean, ByVal NoQueue As Boolean, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, ByRef Res As ControllerFunction)


        If colDevicesCreate Is Nothing Then
            Exit Sub
        End If
        If colDevicesCreate.Count < 1 Then
            Exit Sub
        End If

        Dim CDItem As clsDevicesInfo = Nothing
        Dim CDIndex As Integer
        Try


            For CDIndex = 0 To colDevicesCreate.Count - 1
                Try
                    CDItem = colDevicesCreate.Item(CDIndex)
                Catch ex As Exception
                    CDItem = Nothing
                End Try
                If CDItem Is Nothing Then
                    Continue For
                End If
                If CDItem.StopCreate Then
                    Continue For
                End If
                If CDItem.NotListening Then
                    Continue For
                End If
                ' Entries whose SecurityDevice does not match the Security argument are left for
                ' the call made with the other value.
                If CDItem.SecurityDevice <> Security Then
                    Continue For
                End If

                ' On an import, a found node that is not a listener cannot be queried now; it is
                ' queued for sync at its next wake-up if it has WakeUp, and skipped either way.
                If CDItem.Found And (SyncScanType = ZW_ConstantsEnums.SyncType.From_Import) Then
                    If IsListener(CDItem.Node_ID) = False Then
                        If CDItem.FoundDevice IsNot Nothing Then


                            If CDItem.FoundDevice.ZWRoot.CheckClass(Types.WakeUp) Then

                                Devices_80_QueueWakeUpSync(CDItem.FoundDevice)
                            End If
                        End If

                        Continue For
                    End If
                End If

                If CDItem.Found Then
                    If CDItem.FoundDevice IsNot Nothing Then
                        ' A found node with a stored manufacturer ID above zero gets its three IDs
                        ' copied into the entry.
                        If CDItem.FoundDevice.ZWRoot.Manufacturer_ID > 0 Then

                            CDItem.Manufacturer_ID = CDItem.FoundDevice.ZWRoot.Manufacturer_ID
                            CDItem.Manufacturer_Prod_ID = CDItem.FoundDevice.ZWRoot.Manufacturer_Prod_ID
                            CDItem.Manufacturer_Prod_Type = CDItem.FoundDevice.ZWRoot.Manufacturer_Prod_Type

                            colDevicesCreate.Item(CDIndex) = CDItem

                            ' Light and import syncs stop at the stored IDs; other sync types fall
                            ' through and query the node again.
                            If SyncScanType = ZW_ConstantsEnums.SyncType.Light Then
                                Continue For
                            Else
                                If SyncScanType = ZW_ConstantsEnums.SyncType.From_Import Then Continue For
                            End If

                        End If
                    End If
                End If

                ' Queries the node and stores the manufacturer IDs in the collection, or marks the
                ' entry StopCreate if it gets no reply.
                Devices_03_XDS_Manufacturer_Util(CDIndex, NoQueue, SyncScanType, Res)

                'Check for the Version command class so we can get the Z-Wave version information
                If CDItem.CheckClass(Types.Version) Then

                    ' Nodes with manufacturer ID 29 get a 250 ms pause before the version query.
                    If CDItem.Manufacturer_ID = 29 Then
                        DoWait(250)
                    End If

                    ' When the entry has no version yet, the found device's stored version is
                    ' copied in; the query below only overwrites it if the node answers.
                    If CDItem.Node_Version_Info._ZWave = 0 Then
                        If CDItem.FoundDevice IsNot Nothing Then

                            'Ensure we have something to test
                            CDItem.Node_Version_Info.CopyFrom(CDItem.FoundDevice.ZWRoot.Node_Version_Info)
                        End If
                    End If

                    ' A False result is only logged as a warning; the node is not stopped.
                    If Devices_05_XDS_AdditionalDetails_Util_Version(CDIndex, Res, SyncScanType, NoQueue) = False Then
                        LogWarning("Node " & CDItem.Node_ID.ToString & " supports version information but version information could not be retrieved.", Res)
                    End If

                    'Fresh copy
                    Try
                        ' Re-read because the utilities store their results in the collection, and
                        ' a utility may have marked the entry StopCreate.
                        CDItem = colDevicesCreate.Item(CDIndex)
                    Catch ex As Exception
                        CDItem = Nothing
                    End Try
                    If CDItem Is Nothing Then
                        Continue For
                    End If
                    If CDItem.StopCreate Then
                        Continue For
                    End If
                    If CDItem.NotListening Then
                        Continue For
                    End If

                    ' A zero major version means nothing was obtained, so nothing is logged.
                    If CDItem.Node_Version_Info._ZWave <> 0 Then
                        LogInfo("Node " & CDItem.Node_ID.ToString & " is Z-Wave version: " & CDItem.Node_Version_Info.ToVersionString, Res)
                    End If

                End If


                If Not Res Is Nothing Then
                    If Not Res.Abort Then
                        Res.OperationTime = DateTime.Now
                    End If
                End If

            Next

        Catch ex As Exception
            LogError("Error in Device Sync, Manufacturer: " & ex.Message, Res)

        End Try

    End Sub

    ''' <summary>
    ''' Reads the node's manufacturer, product type and product ID from a Manufacturer Specific
    ''' reply into the entry and its ZWRoot, then writes the entry back. If the node gives no reply,
    ''' or an empty one, the entry is marked StopCreate and the method exits. It first tries to
    ''' gather the class list when the network holds one entry or none for this node.
    ''' </summary>
    Friend Sub Devices_03_XDS_Manufacturer_Util(ByVal CDIndex As Integer, ByVal NoQueue As Boolean, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, ByRef Res As ControllerFunction)
        Dim CDItem As clsDevicesInfo = Nothing
        Dim Zwave As ZWaveAPI

        'Set the specific device
        Try
            CDItem = colDevicesCreate.Item(CDIndex)
        Catch ex As Exception
            CDItem = Nothing
        End Try
        If CDItem Is Nothing Then
            Exit Sub
        End If


        'Initialise...
        Zwave = Nothing

        '############# If security networking is agreeable to then proceed to the next step #############

        'Load what classes this controller has
        Dim ClassInfoMissing As Boolean
        ClassInfoMissing = False
        'Proceed with security traffic if present and enabled
        Dim sec As Boolean = False
        Try


            '############## Get the specific node (1) ##############

            'Get device network address
            Zwave = DM.GetNodeIF(CDItem.Node_ID, MyNetwork().HomeID)

            ' A class list of one entry or none counts as not loaded, and
            ' Devices_02_CDS_Classes_Util is asked to gather it.
            If Zwave.MyNetwork.Classes_Supported(CDItem.Node_ID) IsNot Nothing AndAlso Zwave.MyNetwork.Classes_Supported(CDItem.Node_ID).Length > 1 Then
                'All good
            Else
                'Attempt to trigger class gather
                Devices_02_CDS_Classes_Util(CDIndex, SyncScanType, NoQueue, CDItem)
            End If

            If Zwave.MyNetwork.Classes_Supported(CDItem.Node_ID) IsNot Nothing AndAlso Zwave.MyNetwork.Classes_Supported(CDItem.Node_ID).Length > 1 Then
                'All good
            Else
                ' Here ClassInfoMissing means that class information is still missing after the gather
                ' attempt.
                ClassInfoMissing = True
            End If

            sec = True


            'Are we proceeding?
            If sec = True Then

                Dim NIF_Manufacturer As Byte()
                ' NoQueue is passed on to the request; a Nothing or empty reply both mean the node
                ' did not answer.
                NIF_Manufacturer = Zwave.App.MANUFACTURER_SPECIFIC_MANUFACTURER_SPECIFIC_GET(CDItem.Node_ID, NoQueue)
                If NIF_Manufacturer Is Nothing Then
                    LogWarning("Failed to get manufacturer information from node " & CDItem.Node_ID.ToString, Res)
                    CDItem.StopCreate = True
                    colDevicesCreate.Item(CDIndex) = CDItem
                    Exit Sub
                End If
                If NIF_Manufacturer.Length < 1 Then
                    LogWarning("Failed to get manufacturer information from node " & CDItem.Node_ID.ToString, Res)
                    CDItem.StopCreate = True
                    colDevicesCreate.Item(CDIndex) = CDItem
                    Exit Sub
                End If
                ' Only a reply whose first byte is 114 is parsed; any other reply leaves the IDs
                ' as they were and the entry is not written back.
                If NIF_Manufacturer(0) = 114 Then
                    '2 bytes =  Manufacturer
                    '2 bytes =  ProductType
                    '2 bytes = ProductID
                    'Record the value

                    CDItem.Manufacturer_ID = NIF_Manufacturer(3) + (NIF_Manufacturer(2) * 256)
                    CDItem.Manufacturer_Prod_Type = NIF_Manufacturer(5) + (NIF_Manufacturer(4) * 256)
                    CDItem.Manufacturer_Prod_ID = NIF_Manufacturer(7) + (NIF_Manufacturer(6) * 256)
                    ' An ID of 30 with product type 2 or 4 and product ID 1 or 2 is recorded as
                    ' 12; for example, 30/4/1 becomes 12.
                    If CDItem.Manufacturer_ID = 30 Then 'Old ICM ID
                        If (CDItem.Manufacturer_Prod_Type = 2 Or CDItem.Manufacturer_Prod_Type = 4) And (CDItem.Manufacturer_Prod_ID = 1 Or CDItem.Manufacturer_Prod_ID = 2) Then
                            'z-stick and the z-port are really ID 12
                            CDItem.Manufacturer_ID = 12
                        End If
                    End If

                    ' The root object gets the same IDs, so later reads from ZWRoot agree with the
                    ' entry, and the found-device path in Devices_03_Manufacturer can reuse them.
                    CDItem.ZWRoot.Manufacturer_ID = CDItem.Manufacturer_ID
                    CDItem.ZWRoot.Manufacturer_Prod_ID = CDItem.Manufacturer_Prod_ID
                    CDItem.ZWRoot.Manufacturer_Prod_Type = CDItem.Manufacturer_Prod_Type

                    Dim sMfg As String = MfgIDToString(CDItem.Manufacturer_ID)
                    ' A name lookup that returns Nothing or empty is logged as UNKNOWN.
                    If sMfg Is Nothing Then sMfg = ""
                    If sMfg = "" Then
                        sMfg = "UNKNOWN"
                    End If

                    ' Each ID is logged in decimal and hex, for example 258=102H.
                    LogInfo("Manufacturer information for node " & CDItem.Node_ID.ToString & ", ID: " & CDItem.Manufacturer_ID.ToString & "=" & Hex(CDItem.Manufacturer_ID) & "H (" & sMfg & "), Type: " & CDItem.Manufacturer_Prod_Type.ToString & "=" & Hex(CDItem.Manufacturer_Prod_Type) & "H, ID: " & CDItem.Manufacturer_Prod_ID.ToString & "=" & Hex(CDItem.Manufacturer_Prod_ID) & "H", Res)
                    colDevicesCreate.Item(CDIndex) = CDItem

                End If

                '############## Get the specific node (3) ##############
                '#######################################################

            Else
                If ClassInfoMissing = True Then
                    If IsListener(CDItem.Node_ID) Then
                        LogWarning("Node " & CDItem.Node_ID.ToString & " does not have class information loaded so support of the manufacturer information could not be determined.", Res)
                    End If
                Else
                    If IsListener(CDItem.Node_ID) Then
                        LogWarning("Node " & CDItem.Node_ID.ToString & " does not support the manufacturer specific command class - it is either a really old device or there was a communications problem.", Res)
                    End If
                End If
            End If


        Catch ex As Exception
            ' Exceptions are logged but leave StopCreate as it was, so the node can still go
            ' through later steps.
            LogError("Could not get manufacturer information for node " & CDItem.Node_ID.ToString & " due to an exception: " & ex.Message, Res)
        End Try

    End Sub

#End Region
#Region "Version but not Wake Up"

#End Region

#End Region


End Class

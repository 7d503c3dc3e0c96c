Imports System.IO
Imports System.Web

Imports System.Web.Script.Serialization
Imports HomeSeerAPI
Imports Scheduler
Imports Zensys.ZWave.CommandClasses
Imports Zensys.ZWave

Imports ZWave_Company
Partial Class clsZwave

#Region "Devices - 70 to ..."
    Friend Sub Devices_70_DoEnergyDevice(ByRef zd As clsZWaveDevice)
        ' Devices that match none of the cases below are still registered, using the Misc type.
        Dim vDevEnum As HomeSeerAPI.EnergyAPIModule.enumEnergyDevice = HomeSeerAPI.EnergyAPIModule.enumEnergyDevice.Misc
        Select Case zd.ZWRoot.Manufacturer_ID  'sent manufacturerID ? uses word, not byte
            Case 134  'Aeotec
                Select Case zd.ZWRoot.Manufacturer_Prod_Type

                    Case 2  '// Appliance Switch
                        Select Case zd.ZWRoot.Manufacturer_Prod_ID

                            Case 9, 28  ' ZW096 Outdoor Smart Switch / ZW096 Outdoor Smart Switch US
                                vDevEnum = EnergyAPIModule.enumEnergyDevice.Well
                        End Select 'zd.ZWROOT.Manufacturer_Prod_ID

                    Case 3  '// Smart Switch

                        Select Case zd.ZWRoot.Manufacturer_Prod_ID

                            'new - 11/10/2016
                            Case 10     '10 PA01 Power Strip / PA01 Power Strip US / PA01 Power Strip AU
                                vDevEnum = EnergyAPIModule.enumEnergyDevice.Multi_Outlet

                            Case 6, 18, 26 '   // Aeotec 6 / Aeon Labs 7 / Gen5 Plug In
                                vDevEnum = EnergyAPIModule.enumEnergyDevice.Outlet

                            Case 11, 19, 25, 27 '  // Aeon Labs 8 / ZWA002 In Wall Module / EU Plug In / US Plug In
                                vDevEnum = EnergyAPIModule.enumEnergyDevice.Misc

                            Case 24     ' //  zwa012 / z-wave smart switch 6
                                vDevEnum = EnergyAPIModule.enumEnergyDevice.Outlet


                        End Select  'zd.ZWROOT.Manufacturer_Prod_ID
                End Select   'zd.ZWROOT.Manufacturer_Prod_Type
        End Select   'zd.ZWROOT.Manufacturer_ID
        ' The log line is written before registration, so it appears even if
        ' Energy_SetEnergyDevice fails.
        Util.LogInfo("Adding " & Util.DeviceName(zd) & " as an Energy tracking device.")
        ' Registration happens for every device passed in, whatever its manufacturer.
        Globals.hs.Energy_SetEnergyDevice(zd.dvRef, vDevEnum)
    End Sub
    Friend Sub Devices_80_QueueWakeUpSync(ByRef zd As clsZWaveDevice)
        'can you a sensor without batteries?
        If zd Is Nothing Then Exit Sub
        ' Devices without ZWData and child devices never get a wake-up sync queued.
        If zd.ZWData Is Nothing Then Exit Sub
        If zd.CHILD Then Exit Sub
        Dim hsdv As Scheduler.Classes.DeviceClass = zd.HSDV()
        Dim newCQ As clsWakeUp_Queue_Item = Nothing
        If hsdv IsNot Nothing Then
            Dim vAssocdevs As Integer() = hsdv.AssociatedDevices(Globals.hs)
            If vAssocdevs IsNot Nothing Then
                If vAssocdevs.Count > 0 Then
                    ' Any associated reference that still exists in HomeSeer ends the sub, so no
                    ' full sync is queued. Associated references that no longer exist are ignored.
                    For Each n As Integer In vAssocdevs
                        If Globals.hs.DeviceExistsRef(n) Then
                            Exit Sub  'work device exists, don't deal with it
                        End If
                    Next
                End If  'has assoc devs
            End If  'assoc devs
        End If   'hsdv

        ' The queue is created on first use, so the Count check below never sees Nothing.
        If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue
        newCQ = Nothing

        'on addition to hs, kick off a wakeup sync
        'dbsync (once) when a device goes from listener->flirs
        If zd.ZWRoot.WakeUp_CQ.Count > 0 Then
            Dim FullSyncRequired As Boolean = False
            Dim q As New Queue
            ' Each item is dequeued into a temporary queue and then put back, so the original
            ' order survives the scan. Nothing entries are not carried over, so this pass also
            ' drops them from WakeUp_CQ.
            While zd.ZWRoot.WakeUp_CQ.Count > 0
                newCQ = zd.ZWRoot.WakeUp_CQ.Dequeue
                If newCQ Is Nothing Then Continue While
                If newCQ.item_type = enumWakeUp_Queue_Item_Types.FULL_SYNC Then FullSyncRequired = True
                q.Enqueue(newCQ)
            End While
            While q.Count > 0
                newCQ = q.Dequeue
                zd.ZWRoot.WakeUp_CQ.Enqueue(newCQ)
            End While
            ' A FULL_SYNC is already waiting, so no second one is added and the device is not
            ' saved again. Without this check, every call would stack another full sync.
            If FullSyncRequired Then Exit Sub
        End If
        newCQ = New clsWakeUp_Queue_Item
        newCQ.item_type = enumWakeUp_Queue_Item_Types.FULL_SYNC
        zd.ZWRoot.WakeUp_CQ.Enqueue(newCQ)
        ' The queue only persists through this save. An item added without it would be lost on
        ' restart.
        Globals.DoDBConfigItem(Util.DBDoWhat.SaveZWDevice, zd, zd.dvRef)
    End Sub

    ''' <summary>
    ''' Looks for an image file named after the manufacturer, product type and product id of the device
    ''' and assigns it to the device
    ''' </summary>
    ''' <param name="zd">Zwave device</param>
    ''' <returns>False if no matching image file was found</returns>
    ''' <remarks></remarks>
    Private Function Devices_97_SetImages_DefaultImage_Util(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False
        ' A zero total is treated as having no manufacturer information, and no file lookup is
        ' attempted.
        If zd.ZWRoot.Manufacturer_ID + zd.ZWRoot.Manufacturer_Prod_ID + zd.ZWRoot.Manufacturer_Prod_Type = 0 Then Return False

        ' Hex gives upper-case digits and PadLeft pads to 4 without truncating longer values. For
        ' example, IDs 134, type 3, product 10 give the base 0086_0003_000A.
        Dim sMfgID As String = Hex(zd.ZWRoot.Manufacturer_ID).PadLeft(4, "0"c)
        Dim sProdType As String = Hex(CInt(zd.ZWRoot.Manufacturer_Prod_Type)).PadLeft(4, "0"c)
        Dim sProdID As String = Hex(CInt(zd.ZWRoot.Manufacturer_Prod_ID)).PadLeft(4, "0"c)
        Dim sBase As String = ""
        Dim sExt As String = ""
        Dim NotFound As Boolean = False
        Try
            If zd.HSDV() IsNot Nothing Then
                ' The Do loop runs at most once and serves as a breakable block. The first file
                ' found wins, and later names are never tried.
                Do
                    'manufacturer_type_id
                    sExt = ".jpg"
                    ' Search order is type_id, then type alone, then id_type. Within each, the
                    ' extensions are tried as jpg, png, gif, jpeg, bmp.
                    sBase = sMfgID & "_" & sProdType & "_" & sProdID
                    If Devices_97_SetImages_DefaultImage_Util_Func(zd, sBase, sExt) Then Exit Do
                    sExt = ".png"
                    If Devices_97_SetImages_DefaultImage_Util_Func(zd, sBase, sExt) Then Exit Do
                    sExt = ".gif"
                    If Devices_97_SetImages_DefaultImage_Util_Func(zd, sBase, sExt) Then Exit Do
                    sExt = ".jpeg"
                    If Devices_97_SetImages_DefaultImage_Util_Func(zd, sBase, sExt) Then Exit Do
                    sExt = ".bmp"
                    If Devices_97_SetImages_DefaultImage_Util_Func(zd, sBase, sExt) Then Exit Do

                    'manufacturer_type
                    sExt = ".jpg"
                    sBase = sMfgID & "_" & sProdType
                    If Devices_97_SetImages_DefaultImage_Util_Func(zd, sBase, sExt) Then Exit Do
                    sExt = ".png"
                    If Devices_97_SetImages_DefaultImage_Util_Func(zd, sBase, sExt) Then Exit Do
                    sExt = ".gif"
                    If Devices_97_SetImages_DefaultImage_Util_Func(zd, sBase, sExt) Then Exit Do
                    sExt = ".jpeg"
                    If Devices_97_SetImages_DefaultImage_Util_Func(zd, sBase, sExt) Then Exit Do
                    sExt = ".bmp"
                    If Devices_97_SetImages_DefaultImage_Util_Func(zd, sBase, sExt) Then Exit Do

                    'manufacturer_id_type
                    sExt = ".jpg"
                    sBase = sMfgID & "_" & sProdID & "_" & sProdType
                    If Devices_97_SetImages_DefaultImage_Util_Func(zd, sBase, sExt) Then Exit Do
                    sExt = ".png"
                    If Devices_97_SetImages_DefaultImage_Util_Func(zd, sBase, sExt) Then Exit Do
                    sExt = ".gif"
                    If Devices_97_SetImages_DefaultImage_Util_Func(zd, sBase, sExt) Then Exit Do
                    sExt = ".jpeg"
                    If Devices_97_SetImages_DefaultImage_Util_Func(zd, sBase, sExt) Then Exit Do
                    sExt = ".bmp"
                    If Devices_97_SetImages_DefaultImage_Util_Func(zd, sBase, sExt) Then Exit Do

                    NotFound = True
                    Exit Do
                Loop
            Else
                NotFound = True
            End If
            ' NotFound is set after all fifteen names have been tried without a match, or when the
            ' device has no HomeSeer device structure.
            Return Not NotFound
        Catch ex As Exception
            ' Any exception during the lookup is reported as no image found.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Assigns the image (and the large image) with the given base name and extension, if the file exists
    ''' </summary>
    ''' <param name="zd">Zwave device</param>
    ''' <param name="Base">file name without extension</param>
    ''' <param name="Ext">file extension</param>
    ''' <returns>True if an image was assigned</returns>
    ''' <remarks></remarks>
    Private Function Devices_97_SetImages_DefaultImage_Util_Func(ByRef zd As clsZWaveDevice, Base As String, Ext As String) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False
        If zd.HSDV() Is Nothing Then Return False

        Dim sImagePath As String = ""
        Dim sFilePath As String = ""
        Dim ImageSet As Boolean = False
        Try
            ' The device stores the path relative to the html folder. Existence is checked against
            ' the same path under gExePath\html.
            sImagePath = "\images\Devices\Z-Wave\" & Base & Ext
            sFilePath = Util.FixPath(Globals.gExePath & "\html" & sImagePath)
            ' When the normal image exists it is assigned and True is returned, even if no _large
            ' file exists. The large image is set only as an extra.
            If File.Exists(sFilePath) Then
                zd.HSDV().Image(Globals.hs) = Util.FixPath(sImagePath)
                ImageSet = True
                sImagePath = "\images\Devices\Z-Wave\" & Base & "_large" & Ext
                sFilePath = Util.FixPath(Globals.gExePath & "\html" & sImagePath)
                If File.Exists(sFilePath) Then zd.HSDV().ImageLarge(Globals.hs) = Util.FixPath(sImagePath)
                Return ImageSet
            End If
            ' With no normal image, a _large file on its own still counts as a match and returns
            ' True.
            sImagePath = "\images\Devices\Z-Wave\" & Base & "_large" & Ext
            sFilePath = Util.FixPath(Globals.gExePath & "\html" & sImagePath)
            If File.Exists(sFilePath) Then
                zd.HSDV().ImageLarge(Globals.hs) = Util.FixPath(sImagePath)
                ImageSet = True
            End If
            Return ImageSet
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' this sub sets the defaultpolling status if not already set, for a particular template type (mfgr_id->model->device)
    ''' </summary>
    ''' <param name="zd">Zwave device</param>
    ''' <param name="PI">ZW data</param>
    ''' <remarks></remarks>
    Private Sub Devices_96_SetPolling_Util(ByRef zd As clsZWaveDevice, PI As strDeviceData)
        If zd Is Nothing Then Exit Sub
        If zd.ZWData Is Nothing Then Exit Sub
        Try
            'DOES NOT WORK FOR MULTI-CHANNEL DEVICES

            'never set polling for the Application Status class!!! 
            Select Case zd.ZWData.CommandClass
                Case Types.ApplicationStatus
                    Exit Sub

            End Select

            ' A rate of 0 means not yet set, so the template interval fills it in. Any nonzero
            ' rate, including a negative one, is kept as it is.
            If zd.ZWData.PollRate = 0 Then zd.ZWData.PollRate = PI.Poll_Interval
            ' If poll rate is not -1 then set pollcounter to 1 to cause a poll
            If zd.ZWData.PollRate > 0 Then zd.ZWData.PollCounter = 1

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' this sub sets the defaultpolling status if not already set, for a particular template type (mfgr_id->model->device)
    ''' </summary>
    ''' <param name="zd">Zwave device</param>
    ''' <remarks></remarks>
    Private Sub Devices_96_SetPolling_Thermostat_Util(ByRef zd As clsZWaveDevice)
        If zd Is Nothing Then Exit Sub
        If zd.ZWData Is Nothing Then Exit Sub
        'see the above sub for how this is written
        Try

            ' Unlike Devices_96_SetPolling_Util, these branches overwrite PollRate
            ' unconditionally, whatever rate was already stored.
            Select Case zd.ZWRoot.Manufacturer_ID


                Case 152, 155
                    ' Only child devices get these rates. The root device of these makers is left
                    ' unchanged.
                    If zd.CHILD = False Then Exit Sub
                    If Is2GigCT100(zd) Or Is2GigCT30(zd) Then
                        Select Case zd.ZWData.CommandClass
                            Case Types.Battery                    '0x80 = 128 decimal
                                zd.ZWData.PollRate = 86400
                                If zd.ZWData.PollRate > 0 Then zd.ZWData.PollCounter = 1

                        End Select
                    End If
                    If Is2GigCT30(zd) Then 'CT30
                        Select Case zd.ZWData.CommandClass

                            Case Types.ThermostatFanMode, Types.ThermostatMode, Types.ThermostatSetPoint    '0x44, 0x40, 0x43
                                zd.ZWData.PollRate = 3600
                            Case Types.SensorMultilevel, Types.ThermostatOperatingState, Types.ThermostatFanState    '0x31, 0x42, 0x45
                                zd.ZWData.PollRate = 1800
                            ' Other command classes leave both PollRate and PollCounter as they
                            ' were.
                            Case Else
                                Exit Sub
                        End Select
                        If zd.ZWData.PollRate > 0 Then zd.ZWData.PollCounter = 1

                    End If


                Case 91
                    If zd.CHILD = False Then Exit Sub
                    Select Case zd.ZWData.CommandClass

                        Case Types.ThermostatFanState  '0x45 = 69 decimal
                            zd.ZWData.PollRate = 600
                            If zd.ZWData.PollRate > 0 Then zd.ZWData.PollCounter = 1
                        Case Types.ThermostatOperatingState  '0x42 = 66 decimal
                            zd.ZWData.PollRate = 300
                            If zd.ZWData.PollRate > 0 Then zd.ZWData.PollCounter = 1
                    End Select


                Case 57
                    If zd.CHILD = False Then Exit Sub

                    Select Case zd.ZWData.CommandClass

                        Case Types.ThermostatSetPoint    '0x43 = 67 decimal
                            zd.ZWData.PollRate = 900
                            If zd.ZWData.PollRate > 0 Then zd.ZWData.PollCounter = 1

                    End Select

                Case 16

                    ' This branch has no CHILD check, so it applies to the root and child devices
                    ' alike.
                    If zd.ZWRoot.Manufacturer_Prod_ID = 1 And zd.ZWRoot.Manufacturer_Prod_Type = 1 Then
                        Select Case zd.ZWData.CommandClass
                            Case Types.ThermostatFanMode    '0x44 = 68 decimal
                                zd.ZWData.PollRate = 301

                            Case Types.ThermostatFanState   '0x45 = 69 decimal
                                zd.ZWData.PollRate = 301

                            Case Types.ThermostatMode   '0x40 = 64 decimal
                                zd.ZWData.PollRate = 901

                            Case Types.ThermostatOperatingState '0x42 = 66 decimal
                                zd.ZWData.PollRate = 299

                            Case Types.ThermostatSetPoint    '0x43 = 67 decimal
                                zd.ZWData.PollRate = 903

                            Case Types.SensorMultilevel    '0x31 = 49 decimal
                                zd.ZWData.PollRate = 599

                            Case Else
                                Exit Sub
                        End Select

                        If zd.ZWData.PollRate > 0 Then zd.ZWData.PollCounter = 1
                    End If


                Case 139
                    If zd.ZWRoot.Manufacturer_Prod_Type = &H5452 Or zd.ZWRoot.Manufacturer_Prod_ID = &H5431 Then
                        If zd.CHILD = False Then Exit Sub
                        Select Case zd.ZWData.CommandClass
                            Case Types.ThermostatSetPoint    '0x43 = 67 decimal
                                zd.ZWData.PollRate = 900
                                If zd.ZWData.PollRate > 0 Then zd.ZWData.PollCounter = 1

                        End Select
                    End If


                Case 5, 8
                    ' Here the parent is skipped instead of requiring CHILD. Any device that is
                    ' not a parent gets these rates.
                    If zd.PARENT Then Exit Sub
                    Select Case zd.ZWData.CommandClass
                        Case Types.ThermostatFanMode
                            zd.ZWData.PollRate = 301

                        Case Types.ThermostatMode
                            zd.ZWData.PollRate = 901

                        Case Types.ThermostatOperatingState
                            zd.ZWData.PollRate = 299

                        Case Types.ThermostatSetPoint
                            zd.ZWData.PollRate = 903

                        Case Types.SensorMultilevel
                            zd.ZWData.PollRate = 599

                        Case Else
                            Exit Sub
                    End Select
                    If zd.ZWData.PollRate > 0 Then zd.ZWData.PollCounter = 1

            End Select

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Sets the device image, only if the device image is default in HomeSeer
    ''' We search for the vendor and model number in case we have a more precise image, otherwise fall back to the 
    ''' vendor picture
    ''' 
    ''' </summary>
    ''' <param name="zd"></param>
    ''' <param name="PI"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function Devices_97_SetImages_Util(ByRef zd As clsZWaveDevice, PI As strDeviceData) As Boolean
        If zd Is Nothing Then Return False
        Try

            If zd.ZWData Is Nothing Then Return False


            ' Pictures are set only on an initialized root device. Devices where
            ' Is_Device(NodeRoot) is true, and child devices, return False without changes.
            If zd.Not_Initialized Then Return False ' don't set pictures until fully initialized
            If zd.Is_Device(zd.NodeRoot) Then Return False
            If zd.CHILD Then Return False

            Dim ImageSet = False

            Dim hsdv As Scheduler.Classes.DeviceClass = zd.HSDV()

            If hsdv Is Nothing Then Return False 'no device structure to update

            'set device images, etc
            Dim img As String = hsdv.Image(hs)
            If img Is Nothing Then img = ""
            Dim imglarge As String = hsdv.ImageLarge(hs)
            If imglarge Is Nothing Then imglarge = ""
            'no valid image ?
            If img.ToUpper.Contains("IMAGE-NOT-SE") Then img = ""
            If imglarge.ToUpper.Contains("IMAGE-NOT-SE") Then imglarge = ""
            If PI.Prod_Image Is Nothing Then PI.Prod_Image = ""
            ' Prod_Image is trimmed before the empty check, so a name made only of spaces sets
            ' nothing.
            If Not String.IsNullOrEmpty(PI.Prod_Image.Trim) Then

                ' Check for manufacture defined icon
                If String.IsNullOrEmpty(img.Trim) Then
                    hsdv.Image(hs) = Util.FixPath("\images\Devices\Z-Wave\" + PI.Prod_Image.Trim)
                    ImageSet = True

                End If
            End If

            If PI.Prod_Image_Large Is Nothing Then PI.Prod_Image_Large = ""

            If Not String.IsNullOrEmpty(PI.Prod_Image_Large) Then
                ' Only an empty large image is filled, in the same way as the normal image.
                If String.IsNullOrEmpty(imglarge.Trim) Then
                    hsdv.ImageLarge(Globals.hs) = Util.FixPath("\images\Devices\Z-Wave\" + PI.Prod_Image_Large.Trim)
                    ImageSet = True
                End If
            End If
            ' True means at least one of the two images was assigned by this call. An exception
            ' falls through to the function's default of False.
            Return ImageSet
        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Marks the device as the one that takes the node's Basic frames when it is a switch or binary
    ''' sensor on the root endpoint and no other device of the node is marked yet.
    ''' </summary>
    Friend Sub Devices_90_CheckBasic(ByRef zd As clsZWaveDevice)
        If zd Is Nothing OrElse zd.ZWData Is Nothing Then Exit Sub
        If zd.ZWData.CCBasic OrElse zd.ZWData.CommandClass_Instance > 1 Then Exit Sub
        Select Case zd.ZWData.CommandClass
            Case Types.SWITCH_BINARY, Types.SWITCH_MULTILEVEL, Types.SENSOR_BINARY
            Case Else
                Exit Sub
        End Select
        Dim devs() As clsZWaveDevice = Find_Devices_Using_ZWave_NodeID(zd.Node_ID)
        If devs IsNot Nothing Then
            For Each d As clsZWaveDevice In devs
                If d IsNot Nothing AndAlso d.ZWData IsNot Nothing AndAlso d.ZWData.CCBasic Then Exit Sub
            Next
        End If
        zd.ZWData.CCBasic = True
    End Sub

    ''' <summary>
    ''' Default polling for a newly created device (Existed False) and the product images, both from
    ''' the product information of its manufacturer, product type and product ID.
    ''' </summary>
    Friend Sub Devices_96_SetPolling_and_Images(ByRef zd As clsZWaveDevice, ByVal Existed As Boolean)
        If zd Is Nothing OrElse zd.ZWRoot Is Nothing Then Exit Sub
        Dim PI As strDeviceData = DM.ProdInfo(zd.ZWRoot.Manufacturer_ID, zd.ZWRoot.Manufacturer_Prod_Type, zd.ZWRoot.Manufacturer_Prod_ID)
        If Not Existed Then
            Devices_96_SetPolling_Util(zd, PI)
            Devices_96_SetPolling_Thermostat_Util(zd)
        End If
        If Not Devices_97_SetImages_Util(zd, PI) Then Devices_97_SetImages_DefaultImage_Util(zd)
    End Sub
#End Region

#Region "Device - 94's - Various Device Notifications"
    ''' <summary>
    ''' Sets up the status reports (associations, wake-up) of a device through the routine for its
    ''' manufacturer. Manufacturers without a routine need nothing.
    ''' </summary>
    Friend Sub Devices_94_EnableNotifications(ByRef zd As clsZWaveDevice, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, ByVal NoQueue As Boolean, Optional ByRef Res As ControllerFunction = Nothing)
        If zd Is Nothing OrElse zd.ZWRoot Is Nothing Then Exit Sub
        Select Case zd.ZWRoot.Manufacturer_ID
            Case 1 : Devices_94_EnableNotifications_ACT(zd, NoQueue, SyncScanType, Res)
            Case 2 : Devices_94_EnableNotifications_Danfoss(zd, NoQueue, SyncScanType, Res)
            Case 5 : Devices_94_EnableNotifications_Intermatic(zd, NoQueue, SyncScanType, Res)
            Case ZW_ConstantsEnums.Manufacturer_ID.HomeSeer_Technologies, ZW_ConstantsEnums.Manufacturer_ID.Express_Controls : Devices_94_EnableNotifications_Express_Controls(zd, NoQueue, SyncScanType, Res)
            Case 16 : Devices_94_EnableNotifications_RCS(zd, NoQueue, SyncScanType, Res)
            Case 26 : Devices_94_EnableNotifications_Cooper_Wiring(zd, NoQueue, SyncScanType, Res)
            Case 29 : Devices_94_EnableNotifications_Leviton(zd, NoQueue, SyncScanType, Res)
            Case 57 : Devices_94_EnableNotifications_Honeywell(zd, NoQueue, SyncScanType, Res)
            Case 59, 287 : Devices_94_EnableNotifications_IR_Safe_Secure_Schlage(zd, NoQueue, SyncScanType, Res)
            Case 96 : Devices_94_EnableNotifications_EverSpring(zd, NoQueue, SyncScanType, Res)
            Case 112 : Devices_94_EnableNotifications_Home_Manageables(zd, NoQueue, SyncScanType, Res)
            Case 113 : Devices_94_EnableNotifications_LS_Control(zd, NoQueue, SyncScanType, Res)
            Case 122 : Devices_94_EnableNotifications_Merten(zd, NoQueue, SyncScanType, Res)
            Case ZW_ConstantsEnums.Manufacturer_ID.FortrezZ : Devices_94_EnableNotifications_FortrezZ(zd, NoQueue, SyncScanType, Res)
            Case ZW_ConstantsEnums.Manufacturer_ID.Aeotec : Devices_94_EnableNotifications_AeonLabs_Aeotec(zd, NoQueue, SyncScanType, Res)
            Case 139 : Devices_94_EnableNotifications_Trane(zd, NoQueue, SyncScanType, Res)
            Case 144 : Devices_94_EnableNotifications_Black_n_Decker_Kwikset(zd, NoQueue, SyncScanType, Res)
            Case 152 : Devices_94_EnableNotifications_2GIG(zd, NoQueue, SyncScanType, Res)
            Case 265 : Devices_94_EnableNotifications_Vision(zd, NoQueue, SyncScanType, Res)
            Case 271 : Devices_94_EnableNotifications_Fibaro(zd, NoQueue, SyncScanType, Res)
            Case 275 : Devices_94_EnableNotifications_Evolve(zd, NoQueue, SyncScanType, Res)
            Case 278 : Devices_94_EnableNotifications_Chromagic(zd, NoQueue, SyncScanType, Res)
            Case 297 : Devices_94_EnableNotifications_Assa_Abloy_Yale(zd, NoQueue, SyncScanType, Res)
            Case 312 : Devices_94_EnableNotifications_FirstAlert(zd, NoQueue, SyncScanType, Res)
            Case 330 : Devices_94_EnableNotifications_Ecolink(zd, NoQueue, SyncScanType, Res)
            Case 335 : Devices_94_EnableNotifications_Linear(zd, NoQueue, SyncScanType, Res)
            Case 345 : Devices_94_EnableNotifications_Goap(zd, NoQueue, SyncScanType, Res)
            Case 21076 : Devices_94_EnableNotifications_Remotec(zd, NoQueue, SyncScanType, Res)
        End Select
    End Sub
    Friend Sub Devices_94_EnableNotifications_COMPANY_TEMPLATE(ByRef zd As clsZWaveDevice, ByVal NoQueue As Boolean, ByVal SyncScanType As SyncType, Optional ByRef Res As ControllerFunction = Nothing)
        If zd Is Nothing Then
            Util.LogDebug("EnableNotifications_COMPANY called and passed a device that is NOTHING")
            Exit Sub
        End If
        Dim resultstring As String = ""

        Dim res_val_w_INSTANT_STATUS As Boolean = False
        Dim res_val_w_ASSOCIATE As Boolean = False
        Try
        Catch ex As Exception
            Util.LogError("Error, Exception enabling notifications for COMPANY device (" & Util.DeviceName(zd) & "):=" & ex.Message, Res)
        End Try
    End Sub
    'default behavior for the LS Control Portal
    '   anything on 5 is LSCP
    ' LSCP will be set by the site to home/away/sleep or off when used for arming/disarming, 
    '  when set to off, disarms and turns off all alarms
    ' when home, away, or sleep is set, arms the device with the appropriate home, away or sleep setting
    '  when the device goes into alarm mode or the user switches mode, pushes the Z-wave switch state to 0
    '  this sets the sensor state to error until the switch is manually pushed to the next setting.
    '
    Friend Sub Devices_94_EnableNotifications_LS_Control(ByRef zd As clsZWaveDevice, ByVal Priority As Boolean, ByVal SyncScanType As SyncType, Optional ByRef Res As ControllerFunction = Nothing)
        If zd Is Nothing Then
            Util.LogDebug("EnableNotifications_LS_Control called and passed a device that is NOTHING")
            Exit Sub
        End If
        Dim resultstring As String = ""

        Dim res_val_w_INSTANT_STATUS As Boolean = False
        Dim res_val_w_ASSOC_STATUS_PUSH As Boolean = False
        Dim wui_enum_result As eWakeUp_Interval_Set_Result
        ' With no network object nothing is programmed or queued. That includes the
        ' NodeSupportsClass check used for the siren.
        If MyNetwork Is Nothing Then Exit Sub ' no wake up notifications unless networked
        Try
            Select Case zd.ZWRoot.Manufacturer_ID
                Case 2
                    res_val_w_INSTANT_STATUS = True
                    res_val_w_ASSOC_STATUS_PUSH = True

                Case 132
                    If zd.ZWRoot.Manufacturer_Prod_Type = 19 Or zd.ZWRoot.Manufacturer_Prod_Type = 99 Or zd.ZWRoot.Manufacturer_Prod_Type = 97 Then
                        res_val_w_INSTANT_STATUS = True
                        res_val_w_ASSOC_STATUS_PUSH = False
                    End If
                    ' This check is separate from the product type test above, so a siren gets the
                    ' notification GETs whether or not its type matched.
                    If IsFortrezZSiren(zd) Then
                        ' Both notification GETs are sent only when the node reports the
                        ' Notification class. They share the first argument and differ only in the
                        ' second.
                        If MyNetwork.NodeSupportsClass(zd, CommandClasses.Types.Notification) Then
                            zd.API.App.NOTIFICATION_NOTIFICATION_GET_V2_Boolean(zd, 8, 5, Priority)
                            zd.API.App.NOTIFICATION_NOTIFICATION_GET_V2_Boolean(zd, 8, 1, Priority)
                        End If
                    End If
                Case 30
                    res_val_w_INSTANT_STATUS = True
                    res_val_w_ASSOC_STATUS_PUSH = True
                Case 113
                    If zd.ZWRoot.Manufacturer_Prod_ID = 861 Then
                        If zd.ZWRoot.Manufacturer_Prod_Type = 2 Or zd.ZWRoot.Manufacturer_Prod_Type = 4 Or zd.ZWRoot.Manufacturer_Prod_Type = 5 Then
                            res_val_w_INSTANT_STATUS = True
                            res_val_w_ASSOC_STATUS_PUSH = False
                        End If
                    End If
                Case 5
                    ' Both the type and the ID must match. Wake-up programming is enabled, but the
                    ' association push is not.
                    If zd.ZWRoot.Manufacturer_Prod_Type = &H4341 And zd.ZWRoot.Manufacturer_Prod_ID = &H9000 Then
                        res_val_w_INSTANT_STATUS = True
                    End If
                Case 96
                    ' One of the four product types must match, together with product ID 1.
                    If (zd.ZWRoot.Manufacturer_Prod_Type = &H101 Or zd.ZWRoot.Manufacturer_Prod_Type = &H202 Or zd.ZWRoot.Manufacturer_Prod_Type = &HB Or zd.ZWRoot.Manufacturer_Prod_Type = &H6) And zd.ZWRoot.Manufacturer_Prod_ID = &H1 Then
                        res_val_w_INSTANT_STATUS = True
                        res_val_w_ASSOC_STATUS_PUSH = True
                    End If


                Case 134
                    If zd.ZWRoot.Manufacturer_Prod_Type = 2 Then
                        res_val_w_ASSOC_STATUS_PUSH = True
                        ' For this product type the association push is always set, but wake-up
                        ' programming happens only when the root lists the Wake_Up class.
                        If zd.ZWRoot.CheckClass(Types.Wake_Up) Then res_val_w_INSTANT_STATUS = True
                    End If
            End Select
            ' This runs after the maker switch, so it overrides any association push chosen above.
            ' It also writes PollRate directly, whatever value was there before.
            If Is2GigCT100(zd) Then
                'oct 24,2012 attempting to fix issues
                'assoc image, wakeup should be disabled - listener
                res_val_w_ASSOC_STATUS_PUSH = False
                zd.ZWData.PollRate = 1800
            End If

            If res_val_w_ASSOC_STATUS_PUSH Then
                ' An association is added only when HomeSeer is not already in group 1, so an
                ' existing association is left untouched.
                If zd.API.App.ASSOCIATION_ASSOCIATION_GET_Get_HomeSeer_Association(zd, 1, Priority, False) = False Then
                    'homeseer isn't associated with channel1 of device (first generically , queue an association SET of HS to device
                    Util.LogInfo("Enabling instant status for Z-Wave device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ")", Res)
                    resultstring = zd.API.App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, Priority, 0)
                    ' Only this exact reply text counts as success. Any other string queues an
                    ' ASSOCIATION_SET_HOMESEER item, group 1, to retry when the device next wakes.
                    If resultstring <> "Association set successfully" Then
                        Util.LogInfo("Instant status for Z-Wave device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") failed.  The command will be queued and sent when it next wakes up.", Res)
                        If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue
                        Dim newCQ As New clsWakeUp_Queue_Item
                        newCQ.item_type = enumWakeUp_Queue_Item_Types.ASSOCIATION_SET_HOMESEER
                        newCQ.assoc_source = zd.Node_ID
                        ' The device itself is the association source and group 1 is the group, so
                        ' HomeSeer is added as the destination.
                        newCQ.assoc_group = 1
                        'wake_up_node as the source, and group
                        'associate ourself as the destination
                        zd.ZWRoot.WakeUp_CQ.Enqueue(newCQ)
                    End If   'resultstring
                End If    'homeseer association exists
            End If 'assoc

            If res_val_w_INSTANT_STATUS Then
                Dim tcur As Integer
                tcur = zd.API.App.WAKE_UP_WAKE_UP_INTERVAL_GET(zd.Node_ID, Priority)
                ' A result of -1 means the interval could not be read. In that case no set is
                ' attempted now, and a 3600 interval item is queued for the next wake-up instead.
                If tcur <> -1 Then 'if we can query the wake_up_interval from the device with a result
                    Util.LogInfo("Programming device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") to send wake-up notifications to HomeSeer.", Res)
                    ' Intervals of 360 or less are raised to 1200 before being written back. For
                    ' example, 300 becomes 1200 and 3600 stays 3600.
                    If tcur <= 360 Then tcur = 1200
                    ' The interval is written on the instance of the current ZWData command class.
                    wui_enum_result = zd.API.App.WAKE_UP_WAKE_UP_INTERVAL_SET(zd, tcur, zd.ZWData.CommandClass_Instance)
                    ' A Failure result is always queued for the next wake-up.
                    ' Queued_Result_Unknown is queued only for non-listeners, because a listener
                    ' with an unknown result is left alone.
                    If wui_enum_result = eWakeUp_Interval_Set_Result.Failure OrElse (wui_enum_result = eWakeUp_Interval_Set_Result.Queued_Result_Unknown And Not IsListener(zd)) Then
                        If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue
                        Dim newCQ As New clsWakeUp_Queue_Item
                        newCQ.item_type = enumWakeUp_Queue_Item_Types.WAKEUP_INTERVAL
                        ' The queued interval is always 3600 here, not the tcur value tried above.
                        newCQ.config_value = 3600
                        zd.ZWRoot.WakeUp_CQ.Enqueue(newCQ)
                    End If  'results from the interval
                Else
                    Util.LogInfo("Programming device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") to send wake-up notifications to HomeSeer.", Res)
                    If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue
                    Dim newCQ As New clsWakeUp_Queue_Item
                    newCQ.item_type = enumWakeUp_Queue_Item_Types.WAKEUP_INTERVAL
                    newCQ.config_value = 3600
                    zd.ZWRoot.WakeUp_CQ.Enqueue(newCQ)
                End If   'device result on wake up interval
            End If  'instant status

        Catch ex As Exception
            Util.LogError("Error, Exception enabling notifications for LS_Control device (" & Util.DeviceName(zd) & "):=" & ex.Message, Res)
        End Try
    End Sub
#End Region

End Class

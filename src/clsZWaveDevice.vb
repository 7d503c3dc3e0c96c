' Wraps one Z-Wave node as a plug-in device, holding four HomeID bytes, a node number and a device
' reference, and reaching everything else through them. Name, location, type and flag properties
' read and write a cached DeviceClass that HSDV refetches by reference whenever the cache is empty
' or its reference differs. Z-Wave data is looked up in DM by reference. When DM has no entry,
' ZWData creates a default one, registers it through ZWData_Set and saves it, which works only
' while ZWRoot can resolve a root for the HomeID and node. SetToNode and SetNonNode rebind the
' device and then save it, and API chooses the ZWaveAPI interface that serves the node, falling
' back to the network's main one.
Imports HomeSeerAPI
Imports Scheduler

<Serializable> Friend Class clsZWaveDevice
    Friend FIRMWARE_UPDATE() As Byte = Nothing
    Friend Firmware_Report() As Byte = Nothing
    Friend Firmware_Record_Sent As Short = 0
    Friend Firmware_Abort As Boolean = False
    Friend Firmware_CRC As Short = 0
    Friend Firmware_ID As UShort = 0
    Friend Firmware_MFG As UShort = 0
    ''' <summary>
    ''' The default maximum fragment size is &amp;H28, which is 40 bytes.
    ''' </summary>
    Friend Firmware_Max_Frag_Size As UShort = &H28
    Friend Firmware_Status As ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS = ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS.Uninitialized
    Friend Firmware_Completion_Status As ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_STATUS_REPORT_STATUS = ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_STATUS_REPORT_STATUS.Uninitialized
    Friend Firmware_Byte_Count As Integer
    Friend Firmware_File As String = ""

    ''' <summary>
    ''' The HomeID bytes. Assignments store the caller's array reference rather than a copy. ZWRoot
    ''' and ZWData_Set reject these bytes when all four are 0, and SetNonNode can set them that way.
    ''' </summary>
    Private mvarHomeRaw(3) As Byte
    Private mvarNode As Byte

    ''' <summary>
    ''' Interface cached by API. It is reused only while it is fully initialized and still matches
    ''' the network and node.
    ''' </summary>
    Private myAPI As ZWaveAPI = Nothing

    Private mvarEnergyPrevValue As Double
    Private mvarEnergyLastReportTime As Date

    Public Property EnergyPrevValue As Double
        Get
            Return mvarEnergyPrevValue
        End Get
        Set(ByVal value As Double)
            mvarEnergyPrevValue = value
        End Set
    End Property

    Public Property EnergyLastReportTime As DateTime
        Get
            Return mvarEnergyLastReportTime
        End Get
        Set(ByVal value As DateTime)
            mvarEnergyLastReportTime = value
        End Set
    End Property

    ''' <summary>
    ''' CHILD and PARENT both read ZWData, so reading either can create and save default Z-Wave data
    ''' when DM has none yet. With no data they are False.
    ''' </summary>
    Public ReadOnly Property CHILD As Boolean
        Get
            If ZWData Is Nothing Then
                Return False
            Else
                Return ZWData.CHILD
            End If
        End Get
    End Property

    Public ReadOnly Property PARENT As Boolean
        Get
            If ZWData Is Nothing Then
                Return False
            Else
                Return ZWData.PARENT
            End If
        End Get
    End Property

    ''' <summary>
    ''' Rejects a missing HomeID or one that is not exactly four bytes long. The node and reference
    ''' are stored without checks.
    ''' </summary>
    Public Sub New(ByVal HomeIDRawIn() As Byte, ByVal NodeIn As Byte, ByVal deviceRef As Integer)
        If HomeIDRawIn Is Nothing Then Throw New System.Exception("New instances of ZWave Device must be provided the HomeID bytes for the network it belongs to.")
        If Not (HomeIDRawIn.Length = 4) Then Throw New System.Exception("New instances of ZWave Device must be provided the HomeID bytes for the network it belongs to.")
        mvarHomeRaw = HomeIDRawIn
        mvarNode = NodeIn
        mvarRef = deviceRef
        ' Evaluating ZWData here is what matters: when the root resolves and the reference is
        ' positive, its getter creates and saves a default data entry if DM has none.
        If ZWRoot IsNot Nothing Then
            If mvarRef > 0 Then
                If ZWData Is Nothing Then
                End If
            End If
        End If
    End Sub

    Private mvarHSDV As Scheduler.Classes.DeviceClass = Nothing
    ''' <summary>
    ''' Returns the cached record, refetching it by mvarRef when the cache is empty or its Ref no
    ''' longer matches. A failed lookup, or one that returns a record with another Ref, leaves
    ''' Nothing. When hs is Nothing no fetch happens and the cached value is returned unchanged.
    ''' </summary>
    Friend Function HSDV() As Scheduler.Classes.DeviceClass

        Dim DoIt As Boolean = False
        If mvarHSDV IsNot Nothing Then
            If Not (mvarHSDV.Ref(Nothing) = mvarRef) Then
                DoIt = True
            End If
        End If
        If mvarHSDV Is Nothing Then DoIt = True
        If DoIt Then
            If hs IsNot Nothing Then
                Try
                    mvarHSDV = hs.GetDeviceByRef(mvarRef)
                Catch ex As Exception
                    mvarHSDV = Nothing
                End Try
                If mvarHSDV IsNot Nothing Then
                    If Not (mvarHSDV.Ref(Nothing) = mvarRef) Then mvarHSDV = Nothing
                End If
            End If
        End If
        Return mvarHSDV
    End Function

    Private mvarRef As Integer = 0
    ''' <summary>
    ''' Changing the reference drops the cached record so that HSDV refetches it. Setting the same
    ''' value again drops it only when InvalidNode(mvarRef) is True.
    ''' </summary>
    Friend Property dvRef As Integer
        Get
            Return mvarRef
        End Get
        Set(ByVal value As Integer)
            If Not (mvarRef = value) Then
                mvarHSDV = Nothing
                mvarRef = value
            Else
                mvarRef = value
                If InvalidNode(mvarRef) Then mvarHSDV = Nothing
            End If
        End Set
    End Property

    Friend ReadOnly Property devValue As Double
        Get
            Try
                ' Any exception yields 0, so 0 cannot be told apart from a failed read.
                Return hs.DeviceValueEx(mvarRef)
            Catch ex As Exception
                Return 0
            End Try
        End Get
    End Property

    Friend ReadOnly Property DeviceType() As HomeSeerAPI.DeviceTypeInfo_m.DeviceTypeInfo
        Get
            If HSDV() IsNot Nothing Then
                Return HSDV.DeviceType_Get(hs)
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Writes a plug-in device type with type 0, the meter enum's numeric value as subtype and its
    ''' name as description, with underscores turned to spaces; for example, a member named A_B
    ''' gives "A B". Nothing is written when hs or the record is missing.
    ''' </summary>
    Friend WriteOnly Property DeviceTypeMeter() As ZW_ConstantsEnums.METER_REPORT_METER_TYPE
        Set(ByVal value As ZW_ConstantsEnums.METER_REPORT_METER_TYPE)
            If hs Is Nothing Then Exit Property
            If HSDV() Is Nothing Then Exit Property
            Dim DTI As New DeviceTypeInfo_m.DeviceTypeInfo
            DTI.Device_API = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Plug_In
            DTI.Device_Type = 0
            DTI.Device_SubType = Convert.ToInt32(value)
            DTI.Device_SubType_Description = value.ToString.Replace("_", " ")
            HSDV.DeviceType_Set(hs) = DTI
        End Set
    End Property

    Friend ReadOnly Property PlugExtraData_Get As PlugExtraData.clsPlugExtraData
        Get
            If HSDV() IsNot Nothing Then
                Return HSDV.PlugExtraData_Get(hs)
            Else
                Return Nothing
            End If
        End Get
    End Property

    Friend WriteOnly Property PlugExtraData_Set As PlugExtraData.clsPlugExtraData
        Set(ByVal value As PlugExtraData.clsPlugExtraData)
            If hs Is Nothing Then Exit Property
            If HSDV() Is Nothing Then Exit Property
            ' Nothing is replaced by a new empty clsPlugExtraData, so the record always receives
            ' an object.
            If value Is Nothing Then
                Dim tmp As New PlugExtraData.clsPlugExtraData
                HSDV.PlugExtraData_Set(hs) = tmp
            Else
                HSDV.PlugExtraData_Set(hs) = value
            End If
        End Set
    End Property

    Friend Sub Interface_Set()
    End Sub

    ''' <summary>
    ''' Raised by the Name and Location getters and setters whenever a value differs from the last
    ''' one seen. Nothing in this class clears it; only a write to NameLocUpdateNeeded does.
    ''' </summary>
    Private mvarLUN As Boolean
    Friend Property NameLocUpdateNeeded As Boolean
        Get
            Return mvarLUN
        End Get
        Set(ByVal value As Boolean)
            mvarLUN = value
        End Set
    End Property

    ''' <summary>
    ''' Last name seen. It is compared after trimming, so changes only in surrounding spaces never
    ''' raise the flag.
    ''' </summary>
    Private OldName As String = ""
    Friend Property Name As String
        Get
            Dim Value As String = ""
            ' The getter also tracks changes: a non-blank name that differs, after trimming, from
            ' OldName is recorded and raises the flag. For example, the first read of "Lamp"
            ' raises it because OldName starts empty. When hs is Nothing, the record is queried
            ' with Nothing in its place.
            If HSDV() Is Nothing Then
                Return ""
            Else
                If hs Is Nothing Then
                    Value = HSDV.Name(Nothing)
                    If OldName Is Nothing Then OldName = ""
                    If Value Is Nothing Then Value = ""
                    If Not [String].IsNullOrEmpty(Value.Trim) And Not (Value.Trim = OldName.Trim) Then
                        OldName = Value
                        mvarLUN = True
                    End If
                    Return Value
                Else
                    Value = HSDV.Name(hs)
                    If OldName Is Nothing Then OldName = ""
                    If Value Is Nothing Then Value = ""
                    If Not [String].IsNullOrEmpty(Value.Trim) And Not (Value.Trim = OldName.Trim) Then
                        OldName = Value
                        mvarLUN = True
                    End If
                    Return Value
                End If
            End If
        End Get
        Set(ByVal value As String)
            ' A null name becomes "Z-Wave Device " followed by the reference, giving "Z-Wave
            ' Device 42" for reference 42. Unlike the getter, the setter raises the flag even for
            ' a blank name if it differs from OldName.
            If value Is Nothing Then value = "Z-Wave Device " & dvRef.ToString
            If HSDV() Is Nothing Then Return
            If hs Is Nothing Then Return
            HSDV.Name(hs) = value
            If OldName Is Nothing Then OldName = ""
            If Not (OldName.Trim = value.Trim) Then
                OldName = value
                mvarLUN = True
            End If
        End Set
    End Property

    Private OldLocation As String = ""
    Friend Property Location As String
        Get
            ' Same change tracking as Name, using OldLocation.
            Dim Value As String = ""
            If HSDV() Is Nothing Then
                Return ""
            Else
                If hs Is Nothing Then
                    Value = HSDV.Location(Nothing)
                    If OldLocation Is Nothing Then OldLocation = ""
                    If Value Is Nothing Then Value = ""
                    If Not [String].IsNullOrEmpty(Value.Trim) And Not (Value.Trim = OldLocation.Trim) Then
                        OldLocation = Value
                        mvarLUN = True
                    End If
                    Return Value
                Else
                    Value = HSDV.Location(hs)
                    If OldLocation Is Nothing Then OldLocation = ""
                    If Value Is Nothing Then Value = ""
                    If Not [String].IsNullOrEmpty(Value.Trim) And Not (Value.Trim = OldLocation.Trim) Then
                        OldLocation = Value
                        mvarLUN = True
                    End If
                    Return Value
                End If
            End If
        End Get
        Set(ByVal value As String)
            ' Null becomes an empty string. Nothing is written and the flag is untouched when the
            ' record or hs is missing.
            If value Is Nothing Then value = ""
            If HSDV() Is Nothing Then Return
            If hs Is Nothing Then Return
            HSDV.Location(hs) = value
            If OldLocation Is Nothing Then OldLocation = ""
            If Not (OldLocation.Trim = value.Trim) Then
                OldLocation = value
                mvarLUN = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Plain pass-through with no change tracking, so Location2 edits never raise
    ''' NameLocUpdateNeeded.
    ''' </summary>
    Friend Property Location2 As String
        Get
            If HSDV() Is Nothing Then
                Return ""
            Else
                If hs Is Nothing Then
                    Return HSDV.Location2(Nothing)
                Else
                    Return HSDV.Location2(hs)
                End If
            End If
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = ""
            If HSDV() Is Nothing Then Return
            If hs Is Nothing Then Return
            HSDV.Location2(hs) = value
        End Set
    End Property

    Friend ReadOnly Property Address As String
        Get
            If HSDV() Is Nothing Then
                Return ""
            Else
                If hs Is Nothing Then
                    Return HSDV.Address(Nothing)
                Else
                    Return HSDV.Address(hs)
                End If
            End If
        End Get
    End Property

    Friend Sub Address_Set()
    End Sub

    Friend Property Device_Type_String As String
        Get
            If HSDV() Is Nothing Then
                Return ""
            Else
                If hs Is Nothing Then
                    Return HSDV.Device_Type_String(Nothing)
                Else
                    Return HSDV.Device_Type_String(hs)
                End If
            End If
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = ""
            If HSDV() Is Nothing Then Return
            If hs Is Nothing Then Return
            ' Ensures the "Z-Wave " prefix: " Switch" becomes "Z-Wave Switch", while a value that
            ' already starts with the prefix is stored untrimmed.
            If Not value.StartsWith("Z-Wave ") Then
                value = "Z-Wave " & value.Trim
            End If
            HSDV.Device_Type_String(hs) = value
        End Set
    End Property

    Friend Property Can_Dim As Boolean
        Get
            If HSDV() Is Nothing Then
                Return False
            Else
                ' The getter passes hs even when it is Nothing, whereas the setter returns early
                ' in that case; Status_Support does the same.
                Return HSDV.Can_Dim(hs)
            End If
        End Get
        Set(ByVal value As Boolean)
            If HSDV() Is Nothing Then Return
            If hs Is Nothing Then Return
            HSDV.Can_Dim(hs) = value
        End Set
    End Property

    Friend Property Status_Support As Boolean
        Get
            If HSDV() Is Nothing Then
                Return False
            Else
                Return HSDV.Status_Support(hs)
            End If
        End Get
        Set(ByVal value As Boolean)
            If HSDV() Is Nothing Then Return
            If hs Is Nothing Then Return
            HSDV.Status_Support(hs) = value
        End Set
    End Property

    Friend Sub MISC_Set(ByVal What As Enums.dvMISC)
        If HSDV() Is Nothing Then Return
        If hs Is Nothing Then Return
        HSDV.MISC_Set(hs, What)
    End Sub

    Friend Sub MISC_Clear(ByVal What As Enums.dvMISC)
        If HSDV() Is Nothing Then Return
        If hs Is Nothing Then Return
        HSDV.MISC_Clear(hs, What)
    End Sub

    Friend Function MISC_Check(ByVal What As Enums.dvMISC) As Boolean
        If HSDV() Is Nothing Then Return False
        Try
            ' Any exception reads as False, so an unset flag and a failed check look the same.
            Return HSDV.MISC_Check(hs, What)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes by dvRef through hs, but only after HSDV resolves the record. Null becomes an empty
    ''' string and errors are swallowed.
    ''' </summary>
    Friend Sub Set_String(ByVal Value As String, ByVal Update As Boolean)
        If hs Is Nothing Then Return
        If HSDV() Is Nothing Then Return
        If Value Is Nothing Then Value = ""
        Try
            hs.SetDeviceString(dvRef, Value, Update)
        Catch ex As Exception
        End Try
    End Sub

    Private mvarDeleted As Boolean = False
    Friend Property Deleted As Boolean
        Get
            Return mvarDeleted
        End Get
        Set(ByVal value As Boolean)
            mvarDeleted = value
        End Set
    End Property

    ''' <summary>
    ''' A parent device returns itself. Otherwise the parent reference comes from hs and the
    ''' matching object from DM.Device_Get. A failure at either step, or a reference below 1, gives
    ''' Nothing.
    ''' </summary>
    Friend Function GetParent() As clsZWaveDevice
        If PARENT Then Return Me
        If HSDV() Is Nothing Then Return Nothing
        Dim ParentRef As Integer = 0
        Try
            ParentRef = hs.GetDeviceParentRefByRef(dvRef)
        Catch ex As Exception
            ParentRef = 0
        End Try
        If ParentRef < 1 Then Return Nothing
        Dim ParentDev As clsZWaveDevice = Nothing
        Try
            ParentDev = DM.Device_Get(ParentRef)
        Catch ex As Exception
            ParentDev = Nothing
        End Try
        Return ParentDev
    End Function

    ''' <summary>
    ''' Reports the node number held by the resolved root, not mvarNode. Nothing converts to 0 for a
    ''' Byte, so 0 means either no root or a failed read.
    ''' </summary>
    Public ReadOnly Property Node_ID As Byte
        Get
            Try
                If ZWRoot Is Nothing Then Return Nothing
                Return ZWRoot.NodeID
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' True while the device has no Z-Wave root node data yet.
    ''' </summary>
    Friend ReadOnly Property Not_Initialized As Boolean
        Get
            Return ZWRoot Is Nothing
        End Get
    End Property

    ''' <summary>
    ''' Node ID of the interface (controller) this device is reached through, or 0 without one.
    ''' </summary>
    Friend ReadOnly Property NodeRoot As Byte
        Get
            Dim iface As ZWaveAPI = API()
            If iface Is Nothing Then Return 0
            Return iface.CTRL_Node
        End Get
    End Property

    ''' <summary>
    ''' True when this device belongs to the given node.
    ''' </summary>
    Friend Function Is_Device(ByVal NodeID As Byte) As Boolean
        ' NodeID 0 never matches, so a device whose Node_ID reads 0 cannot match any node.
        Return NodeID <> 0 AndAlso Node_ID = NodeID
    End Function

    ''' <summary>
    ''' Prefers the HomeID bytes stored in ZWData and falls back to the bytes this object holds.
    ''' Reading this property can create ZWData.
    ''' </summary>
    Public ReadOnly Property HomeIDRaw As Byte()
        Get
            Try
                If ZWData Is Nothing Then Return mvarHomeRaw
                Return ZWData.HomeIDRaw
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    Public ReadOnly Property HomeID As String
        Get
            Try
                If ZWData Is Nothing Then
                    ' Logs on every fallback read, then formats the held bytes.
                    LogDebug("ZWData for device with reference " & dvRef.ToString & " is NOTHING")
                    Return HomeIDRawToString(mvarHomeRaw)
                End If
                Return ZWData.HomeID
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Deleted devices never return data. When DM has no entry, one is built from the current root
    ''' and this reference, then registered and saved. With no root, or when registration fails, the
    ''' result is Nothing and nothing is saved. Because many members read ZWData, any of them can
    ''' trigger this creation.
    ''' </summary>
    Public ReadOnly Property ZWData As clsZWaveDataV3dot0
        Get
            Try
                If mvarDeleted Then Return Nothing
                Dim tmp As clsZWaveDataV3dot0 = Nothing
                Try
                    tmp = DM(dvRef)
                Catch ex As Exception
                    tmp = Nothing
                End Try
                If tmp Is Nothing Then
                    If ZWRoot Is Nothing Then Return Nothing
                    tmp = New clsZWaveDataV3dot0(ZWRoot, dvRef)
                    If Not ZWData_Set(tmp) Then Return Nothing
                    Try
                        DoDBConfigItem(DBDoWhat.SaveZWDevice, Me, tmp.dvRef)
                    Catch ex As Exception
                        LogError("Z-Wave device data was NOT successfully written to the database for device " & DeviceName(dvRef) & " (" & dvRef.ToString & ")")
                    End Try
                    Return tmp 'set a new default entry
                Else
                    Return tmp
                End If
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Registers DataIn in DM under its own reference. Before that, it makes sure the network
    ''' exists, adding it if new, and that a root for mvarNode can be found. When the network has no
    ''' root, the main controller's LocalRoot is cached into it. DataIn is never reassigned despite
    ''' being ByRef.
    ''' </summary>
    Friend Function ZWData_Set(ByRef DataIn As clsZWaveDataV3dot0) As Boolean
        If mvarHomeRaw Is Nothing Then Return False
        If Not (mvarHomeRaw.Length = 4) Then Return False
        ' A HomeID whose four bytes are all 0 is refused before any network is added.
        If mvarHomeRaw(0) = 0 Then
            If mvarHomeRaw(1) = 0 Then
                If mvarHomeRaw(2) = 0 Then
                    If mvarHomeRaw(3) = 0 Then Return False
                End If
            End If
        End If
        If Not DM.Network_Exists(mvarHomeRaw) Then
            If Not DM.Network_Add_New(mvarHomeRaw) Then
                Return False
            End If
        End If
        Dim Net As clsZWNetwork_V3dot0 = Nothing
        Try
            Net = DM.Network_Get(mvarHomeRaw)
        Catch ex As Exception
            Net = Nothing
        End Try
        If Net Is Nothing Then
            Return False
        End If
        Dim root As clsZWaveRoot_3dot0 = Nothing
        If Net.ZWRoot(mvarNode) Is Nothing Then
            If Net.gZWave Is Nothing Then Return False
            If Net.gZWave.ZWMain Is Nothing Then Return False
            Try
                root = Net.gZWave.ZWMain.LocalRoot(mvarNode)
            Catch ex As Exception
                root = Nothing
            End Try
            If root IsNot Nothing Then Net.ZWRoot(mvarNode) = root
        Else
            root = Net.ZWRoot(mvarNode)
        End If
        If root Is Nothing Then
            Return False
        End If
        ' The check is on DataIn's reference, not on mvarRef. By this point the network and root
        ' may already have been stored even though registration fails.
        If DataIn.dvRef < 1 Then Return False
        Try
            DM(DataIn.dvRef) = DataIn
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Resolves the root without side effects on DM. It never adds a missing network, and ValidNode
    ''' must accept mvarNode before any root is looked up.
    ''' </summary>
    Friend ReadOnly Property ZWRoot As clsZWaveRoot_3dot0
        Get
            If mvarHomeRaw Is Nothing Then Return Nothing
            If Not (mvarHomeRaw.Length = 4) Then Return Nothing
            If mvarHomeRaw(0) = 0 Then
                If mvarHomeRaw(1) = 0 Then
                    If mvarHomeRaw(2) = 0 Then
                        If mvarHomeRaw(3) = 0 Then Return Nothing
                    End If
                End If
            End If
            Dim Net As clsZWNetwork_V3dot0 = Nothing
            Try
                Net = DM.Network_Get(mvarHomeRaw)
            Catch ex As Exception
                Net = Nothing
            End Try
            If Net Is Nothing Then
                Return Nothing
            End If
            If Not ValidNode(mvarNode) Then
                Return Nothing
            End If
            If Net.ZWRoot(mvarNode) IsNot Nothing Then
                Return Net.ZWRoot(mvarNode)
            Else
                If Net.gZWave Is Nothing Then Return Nothing
                If Net.gZWave.ZWMain Is Nothing Then Return Nothing
                Return Net.gZWave.ZWMain.LocalRoot(mvarNode) 'just return a reference here rather than actually saving it
            End If
        End Get
    End Property

    ''' <summary>
    ''' Detaches the device from its node. A missing or wrong-length HomeID zeroes the four held
    ''' bytes in place, which makes later root and registration lookups fail. The node becomes 0,
    ''' existing data is told through SetNonNode, and the device is saved with errors ignored.
    ''' </summary>
    Friend Sub SetNonNode(ByVal HomeIDRawIn() As Byte)
        If HomeIDRawIn Is Nothing Then
            For i = 0 To 3
                mvarHomeRaw(i) = 0
            Next
        Else
            If Not (HomeIDRawIn.Length = 4) Then
                For i = 0 To 3
                    mvarHomeRaw(i) = 0
                Next
            Else
                mvarHomeRaw = HomeIDRawIn
            End If
        End If
        mvarNode = 0
        If ZWData IsNot Nothing Then ZWData.SetNonNode()
        Address_Set()
        Try
            DoDBConfigItem(DBDoWhat.SaveZWDevice, Me, dvRef)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' mvarHomeRaw is replaced before the node is validated, so an invalid node throws with the new
    ''' HomeID already held. mvarNode changes only once the network has been found.
    ''' </summary>
    Friend Function SetToNode(ByVal HomeIDRawIn() As Byte, ByVal NodeIn As Byte) As Boolean
        If HomeIDRawIn Is Nothing Then Throw New System.Exception("SetNode of ZWave Device must be provided the HomeID bytes for the network it belongs to.")
        If Not (HomeIDRawIn.Length = 4) Then Throw New System.Exception("SetNode of ZWave Device must be provided the HomeID bytes for the network it belongs to.")
        mvarHomeRaw = HomeIDRawIn
        If InvalidNode(NodeIn) Then Throw New System.Exception("SetNode of ZWave Device must be provided the Node ID for the network it belongs to.")
        Dim Net As clsZWNetwork_V3dot0 = Nothing
        Try
            Net = DM.Network_Get(mvarHomeRaw)
        Catch ex As Exception
            Net = Nothing
        End Try
        If Net Is Nothing Then
            Return False
        End If
        mvarNode = NodeIn
        ' Rebinds the data to the network's root, or else to the main controller's LocalRoot,
        ' which is then cached in the network. Reading ZWData here can create it, and any
        ' exception in this block is ignored.
        Try
            If Net.ZWRoot(NodeIn) Is Nothing Then
                If Net.gZWave Is Nothing Then Return False
                If Net.gZWave.ZWMain Is Nothing Then Return False
                If Net.gZWave.ZWMain.LocalRoot(NodeIn) Is Nothing Then Return False
                ZWData.SetToNode(Net.gZWave.ZWMain.LocalRoot(NodeIn))
                Net.ZWRoot(NodeIn) = Net.gZWave.ZWMain.LocalRoot(NodeIn)
            Else
                ZWData.SetToNode(Net.ZWRoot(NodeIn))
            End If
        Catch ex As Exception
        End Try
        ' Success needs a resolvable root, a positive reference and data. Only then is the device
        ' saved, with save errors ignored.
        If ZWRoot IsNot Nothing Then
            If mvarRef > 0 Then
                If ZWData Is Nothing Then Return False
            Else
                Return False
            End If
        Else
            Return False
        End If
        Address_Set()
        Try
            DoDBConfigItem(DBDoWhat.SaveZWDevice, Me, dvRef)
        Catch ex As Exception

        End Try
        Return True
    End Function

    ''' <summary>
    ''' Net is ByRef, so the caller gets back the network that was chosen. Without one, an empty
    ''' HomeID uses the only network when exactly one exists; otherwise the network is found by the
    ''' trimmed, upper-cased HomeID. Reading HomeID can create ZWData.
    ''' </summary>
    Public Function API(Optional ByRef Net As clsZWNetwork_V3dot0 = Nothing) As ZWaveAPI
        If InvalidNode(mvarNode) Then Return Nothing

        If Not ValidHomeID(mvarHomeRaw) Then Return Nothing
        If Net Is Nothing Then
            If [String].IsNullOrEmpty(HomeID.Trim) Then
                If DM.Network_Count = 1 Then Net = DM.Network_Get_One
            Else
                Net = DM.Network_Get_30(HomeID.Trim.ToUpper)
            End If
        End If
        If Net Is Nothing Then Return Nothing

        ' The byte Net(mvarNode) decides the route. A value of 0, 254 or any value InvalidNode
        ' rejects goes straight to the main controller.
        Dim MyNode As Byte = Net(mvarNode)
        If MyNode = 0 Or MyNode = 254 Or InvalidNode(MyNode) Then
            'During node sensing phase (right after connecting to
            'the network..the node IDs are considerably 0 or 254) 
            '...so just send this to the main controller api interface.  
            If Net.gZWave Is Nothing Then Return Nothing
            Return Net.gZWave.ZWMain
        End If
        ' The cached interface is reused only while it is fully initialized, has the same HomeID,
        ' and its controller node equals Net(mvarNode).
        If myAPI IsNot Nothing Then
            If myAPI.InitFull Then
                If myAPI.CTRL_HomeID = Net.HomeID Then
                    If Net(mvarNode) = myAPI.CTRL_Node Then
                        Return myAPI
                    End If
                End If
            End If
        End If

        Dim STUFF As clsZWDataManager.clsZWStuff = Nothing
        STUFF = Net.GetStuff
        If STUFF Is Nothing Then Return Nothing

        Dim iface As ZWaveAPI = Nothing
        ' Otherwise the interface comes from the network's clsZWStuff. A missing or not fully
        ' initialized interface falls back to the main controller without being cached, and only a
        ' fully initialized one is cached in myAPI.
        iface = STUFF.IFace_Get(MyNode, True)
        If iface Is Nothing Then
            If Net.gZWave Is Nothing Then Return Nothing
            Return Net.gZWave.ZWMain
        End If
        If Not iface.InitFull Then
            If Net.gZWave Is Nothing Then Return Nothing
            Return Net.gZWave.ZWMain
        Else
            myAPI = iface
            Return iface
        End If
    End Function

End Class

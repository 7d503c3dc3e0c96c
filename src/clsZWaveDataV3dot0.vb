' Holds the per-device Z-Wave data kept for one HomeSeer device: its device reference, network
' HomeID, node ID, command class and version, poll settings, scene link, notification types and a
' raw support array. Several views are cached on top of one UShort array (mvarSupport):
' Support_Byte, support_byte_switch_multilevel, CentralScene and the Simple AV command list all
' read or write it, and their caches are not cleared when it changes. The Scene property ties the
' device to a scene kept by the network object found through DM, and it saves changes through
' DoDBConfigItem. The constructor needs a Root object and a positive device reference, and these
' fill HomeID, node ID and relationship before any lookup runs.
Imports HomeSeerAPI
Imports HomeSeerAPI.Enums
Imports Zensys.ZWave
Imports Class_NoObfuscation

''' <summary>
''' Marked Serializable, so every field without NonSerialized, including the caches, is stored with
''' the object. Only mvarZWNet is excluded, and MyNetwork looks it up again on first use after
''' loading.
''' </summary>
<Serializable()> Friend Class clsZWaveDataV3dot0

    'Keeps track of the HS device reference ID
    Public dvRef As Integer

    Public ReadOnly Property Version As Double
        Get
            ' A fixed constant, so every instance reports 3.0 whatever data it holds.
            Return 3.0
        End Get
    End Property

    'Used as a "dirty" flag, to indicate that we need to write the ZWData to disk.
    Friend Dirty As Boolean = False

#Region "PARENT / CHILD properties"
    ''' <summary>
    ''' -1 is a sentinel meaning the relationship has not been read from HomeSeer yet. The
    ''' constructor replaces it with Not_Set, so the lazy lookups in PARENT and CHILD run only while
    ''' the field still holds -1.
    ''' </summary>
    Private mvarRelationship As eRelationship = CType(-1, eRelationship) 'local copy

    Public ReadOnly Property PARENT() As Boolean
        Get
            ' Lazy fill: the relationship is fetched from the HomeSeer device only once, and only
            ' when hs is available. If the lookup throws or finds no device, the sentinel stays in
            ' place and the next read tries again.
            If mvarRelationship = CType(-1, eRelationship) Then
                'if we get here, we are in trouble
                If Not hs Is Nothing Then
                    Dim dv As Scheduler.Classes.DeviceClass = Nothing
                    Try
                        dv = hs.GetDeviceByRef(dvRef)
                    Catch ex As Exception
                        dv = Nothing
                    End Try
                    If Not dv Is Nothing Then
                        mvarRelationship = dv.Relationship(hs)
                    End If
                End If
            End If

            ' Standalone devices count as parents too, so both a root and a device with no
            ' children answer True here.
            If mvarRelationship = eRelationship.Parent_Root Then
                Return True
            ElseIf mvarRelationship = eRelationship.Standalone Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property CHILD() As Boolean
        Get
            ' The hs check comes before the sentinel check here, the reverse of PARENT, but the
            ' effect is the same: no lookup happens without hs.
            If Not hs Is Nothing Then
                If mvarRelationship = CType(-1, eRelationship) Then
                    'if we get here, we are in trouble
                    Dim dv As Scheduler.Classes.DeviceClass = Nothing
                    Try
                        dv = hs.GetDeviceByRef(dvRef)
                    Catch ex As Exception
                        dv = Nothing
                    End Try
                    If Not dv Is Nothing Then
                        mvarRelationship = dv.Relationship(hs)
                    End If
                End If
            End If

            ' Only an explicit Child relationship returns True. The sentinel, Not_Set and every
            ' other value give False, so a device can be neither PARENT nor CHILD.
            If mvarRelationship = eRelationship.Child Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

#End Region


#Region "Support_Byte_Switch_Multilevel"
    'The command classes COMMAND_CLASS_SWITCH_MULTILEVEL and COMMAND_CLASS_SWITCH_BINARY both only have a byte
    '  for capabilities, but it serves the same purpose as a byte for several command classes that used to only have a
    '  single byte for capabilities.  So, to accomodate both types of use, we conceal the new style byte that only has
    '  two bytes (one to support COMMAND_CLASS_SWITCH_MULTILEVEL, the other to support COMMAND_CLASS_SWITCH_BINARY as
    '  (in the format of the older style Support_Byte.  This is only meant to be used internally to this plugin
    '  and only when the Command Class to be used has the 1 byte scheme.
    'This code gets the "current" Command_Class... if it's not Switch_Multilevel or Switch_Binary, then we are in
    '  trouble
    Dim mvar_support_byte_switch_multilevel As Byte() = Nothing 'local copy
    ''' <summary>
    ''' Exposes the first two bytes of Support_Byte as a separate two-byte array and caches it. Once
    ''' cached, later changes to Support_Byte are not reflected here.
    ''' </summary>
    Friend Property support_byte_switch_multilevel() As Byte()
        Get
            If Support_Byte Is Nothing Then Return Nothing
            ' Support_Byte is rebuilt on every read, so each of these checks, and each indexed
            ' read below, converts the whole support array again.
            If Support_Byte.Length < 1 Then Return Nothing
            If Not mvar_support_byte_switch_multilevel Is Nothing Then Return mvar_support_byte_switch_multilevel
            Try
                ' Needs at least two support bytes. With a single byte, for example {5}, reading
                ' index 1 throws, the catch clears the cache and Nothing is returned.
                mvar_support_byte_switch_multilevel = New Byte(1) {}
                mvar_support_byte_switch_multilevel(0) = Support_Byte(0)
                mvar_support_byte_switch_multilevel(1) = Support_Byte(1)
                Return mvar_support_byte_switch_multilevel
            Catch ex As Exception
                mvar_support_byte_switch_multilevel = Nothing
                Return Nothing
            End Try
        End Get
        Set(ByVal value As Byte())
            ' Assigning Nothing clears only the cache and leaves Support_Byte as it was. Any other
            ' array replaces the whole support array, not just its first two entries.
            mvar_support_byte_switch_multilevel = value
            If mvar_support_byte_switch_multilevel Is Nothing Then Exit Property
            Support_Byte = mvar_support_byte_switch_multilevel
        End Set
    End Property

#End Region

#Region "Central_Scene"
    ''' <summary>
    ''' Cache of the scene keys deserialized from Support_Byte. Once filled, it is returned as is
    ''' until the setter replaces it.
    ''' </summary>
    Dim mvarCentralScene As clsCentralSceneKeys() = Nothing

    Friend Property CentralScene() As clsCentralSceneKeys()
        Get
            If Support_Byte Is Nothing Then Return Nothing
            If Support_Byte.Length < 1 Then Return Nothing
            If mvarCentralScene IsNot Nothing Then Return mvarCentralScene
            Try
                ' The one-element array seeded here is what gets passed to the deserializer. If
                ' Util.DeSerializeObject reports failure, the cache is cleared so the next read
                ' tries again.
                ReDim mvarCentralScene(0)
                mvarCentralScene(0) = New clsCentralSceneKeys
                If Util.DeSerializeObject(Support_Byte, mvarCentralScene, "CentralScene property GET", False) Then
                    Return mvarCentralScene
                Else
                    mvarCentralScene = Nothing
                    Return Nothing
                End If
            Catch ex As Exception
                mvarCentralScene = Nothing
                Return Nothing
            End Try
        End Get
        Set(ByVal value As clsCentralSceneKeys())
            'need to write to Support_Byte
            mvarCentralScene = value
            ' Setting Nothing clears the cache but leaves the serialized bytes in Support_Byte, so
            ' the next read deserializes them again.
            If mvarCentralScene Is Nothing Then Exit Property
            Try
                ' Support_Byte is handed to the serializer as the target. Any exception is
                ' swallowed, and the cached array stays set even if the bytes were not written.
                Util.SerializeObject(mvarCentralScene, Support_Byte)
            Catch ex As Exception

            End Try
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Raw read of the relationship field with no lookup. Unlike PARENT and CHILD, it can return
    ''' the -1 sentinel.
    ''' </summary>
    Friend ReadOnly Property mvRelate() As eRelationship
        Get
            Return mvarRelationship
        End Get
    End Property

    ''' <summary>
    ''' Write-only setter: it sets the cached relationship directly and bypasses the HomeSeer lookup
    ''' in PARENT and CHILD.
    ''' </summary>
    Public WriteOnly Property Relationship() As eRelationship
        Set(ByVal Value As eRelationship)
            mvarRelationship = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns False when the raw HomeID array is missing or its four bytes are all zero, and True
    ''' otherwise. It reads exactly indexes 0 to 3.
    ''' </summary>
    Private Function ValidHomeID() As Boolean
        If mvarHomeIDRaw Is Nothing Then Return False
        If mvarHomeIDRaw(0) = 0 And mvarHomeIDRaw(1) = 0 And mvarHomeIDRaw(2) = 0 And mvarHomeIDRaw(3) = 0 Then Return False
        Return True
    End Function

#Region "All things Node"
    'clsZWaveDataV3dot0 resides under a Root Node object in the plugin's XML file.  Ipso facto, clsZWaveData could safely keep a
    '  copy of its Root Node's NodeID.  In recent versions of ZWave plugin, though, it became more and more common for the
    '  Root Node to go offline or unavailable for long periods of time.  This is a problem for several of the Command Classes (in
    '  particular Door Lock Logging) because they deliver data that emanates only from the device-level node.  Therefore, we moved
    '  to keeping the NodeID here for all Command Classes.
    Dim mvarNodeID As Byte 'local copy
    ''' <summary>
    ''' When dvRef is positive, each read re-fetches the node ID from the device manager's device
    ''' and stores it in mvarNodeID. If that lookup fails or finds nothing, the last stored value
    ''' (from the constructor, SetToNode or SetNonNode) is returned.
    ''' </summary>
    Friend ReadOnly Property RootNodeID() As Byte
        Get
            If dvRef > 0 Then
                Try
                    Dim DV As clsZWaveDevice = Nothing
                    Try
                        DV = DM.Device_Get(dvRef)
                    Catch ex As Exception
                        DV = Nothing
                    End Try
                    If Not DV Is Nothing Then mvarNodeID = DV.Node_ID
                Catch ex As Exception

                End Try
            End If
            Return mvarNodeID
        End Get
    End Property
    ''' <summary>
    ''' Four bytes of raw HomeID, replaced by the constructor and by SetToNode with the root's
    ''' array.
    ''' </summary>
    Private mvarHomeIDRaw As Byte() = New Byte(3) {}    'local copy

    Friend ReadOnly Property HomeIDRaw() As Byte()
        Get
            ' Returns the internal array itself, not a copy, so writing into the result changes
            ' this object's HomeID.
            Return mvarHomeIDRaw
        End Get
    End Property

    Friend ReadOnly Property HomeID() As String
        Get
            ' Recomputed from the raw bytes on every read. Scene and MyNetwork compare HomeIDs
            ' through this string form.
            Return Util.HomeIDRawToString(mvarHomeIDRaw)
        End Get
    End Property

#End Region

#Region "Command Classes"
    'need to handle the conflict between Command Class VERSION and SECURITY, each of which share the hex value 0x86.
    Public CCBasic As Boolean = False           'local copy
    Dim mvarCommandClass As Integer        'local copy
    ''' <summary>
    ''' Stored as an Integer but narrowed to Byte on both get and set, so only values 0 to 255
    ''' round-trip.
    ''' </summary>
    Public Property CommandClass() As Zensys.ZWave.CommandClasses.Types
        Get
            Return CType(CType(mvarCommandClass, Byte), Zensys.ZWave.CommandClasses.Types)
        End Get
        Set(ByVal value As Zensys.ZWave.CommandClasses.Types)
            ' Assigning a different command class resets CommandClass_Version to 0, so the version
            ' has to be set again after the class. Setting the same class keeps the version.
            If CType(value, Byte) = mvarCommandClass Then
            Else
                CommandClass_Version = 0
            End If
            mvarCommandClass = CType(value, Byte)
        End Set
    End Property

    Public GotCCVersion As Boolean = False
    Dim mvarCommandClass_Version As Byte      'local copy
    ''' <summary>
    ''' Plain storage; the empty If in the setter has no effect on the stored value.
    ''' </summary>
    Public Property CommandClass_Version() As Byte
        Get
            Return mvarCommandClass_Version
        End Get
        Set(ByVal value As Byte)
            If value = mvarCommandClass_Version Then
            Else
            End If
            mvarCommandClass_Version = value
        End Set
    End Property
    Dim mvarCommandClass_Instance As Integer    'local copy
    ''' <summary>
    ''' Plain storage; assignment always overwrites, whether or not the value changed.
    ''' </summary>
    Public Property CommandClass_Instance() As Integer
        Get
            Return mvarCommandClass_Instance
        End Get
        Set(ByVal value As Integer)
            If mvarCommandClass_Instance = value Then
            Else
            End If
            mvarCommandClass_Instance = value
        End Set
    End Property
    Dim mvarMeterSupport As clsMETER_SUPPORTED = Nothing    'local copy
    Public Property Meter_Support_Obj() As clsMETER_SUPPORTED
        Get
            Return mvarMeterSupport
        End Get
        Set(ByVal value As clsMETER_SUPPORTED)
            mvarMeterSupport = value
        End Set
    End Property
    Public Meter_Energy_Rate As Single
#End Region

#Region "Poll"
    Dim mvarPollrate As Integer                      'local copy
    ''' <summary>
    ''' Public counters with no logic in this class; they are read and written elsewhere.
    ''' </summary>
    Public PollCounter As Integer
    Public Poll_Failures As Integer

    ''' <summary>
    ''' PollRate is clamped at zero: assigning -5 stores 0, and positive values are stored
    ''' unchanged.
    ''' </summary>
    Public Property PollRate() As Integer
        Get
            PollRate = mvarPollrate
        End Get
        Set(ByVal Value As Integer)
            If Value < 0 Then Value = 0
            mvarPollrate = Value
        End Set
    End Property

    Dim mvarPollChanges As List(Of PollChange) = Nothing        'local copy
    ''' <summary>
    ''' Never returns Nothing. Both the getter and the setter replace a missing list with a new
    ''' empty one, so callers can add to the result directly.
    ''' </summary>
    Public Property PollChanges() As List(Of PollChange)  'empty if none
        Get
            If mvarPollChanges Is Nothing Then mvarPollChanges = New List(Of PollChange)
            Return mvarPollChanges
        End Get
        Set(ByVal value As List(Of PollChange))
            mvarPollChanges = value
            If mvarPollChanges Is Nothing Then mvarPollChanges = New List(Of PollChange)
        End Set
    End Property
#End Region

    Friend User_Codes_Count As Integer
    Friend Door_Lock_Logging_Max_Records As Short
    Public Scene_Button As Byte

#Region "Scene"
    ''' <summary>
    ''' Forces this device onto its own manual scene name, built from dvRef. If dvRef is 42 the name
    ''' becomes ManualScene_42, and the assignment is skipped when the name already matches.
    ''' </summary>
    Friend Sub Scene_KeepManual()
        If SceneName = "ManualScene_" & dvRef.ToString Then Exit Sub
        SceneName = "ManualScene_" & dvRef.ToString
    End Sub

    Dim mvarScene As clsZWScene = Nothing 'local copy... added in v2.0.1.0
    Dim mvarSceneName As String = ""    'local copy
    ''' <summary>
    ''' Never returns Nothing; a missing name reads as an empty string.
    ''' </summary>
    Friend Property SceneName() As String
        Get
            If mvarSceneName Is Nothing Then mvarSceneName = ""
            Return mvarSceneName
        End Get
        Set(ByVal value As String)
            ' A Nothing or blank value clears both the name and the cached scene. A non-blank
            ' value is trimmed and stored, but the cached scene is kept; the Scene getter later
            ' notices the name mismatch and drops it.
            If value Is Nothing Then
                mvarSceneName = ""
                mvarScene = Nothing
            Else
                If String.IsNullOrEmpty(value.Trim) Then
                    mvarSceneName = ""
                    mvarScene = Nothing
                Else
                    mvarSceneName = value.Trim
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' The getter resolves the scene through the network object by SceneName and caches it. A
    ''' cached scene is dropped when its name differs from SceneName, and the loop runs again.
    ''' </summary>
    Public Property Scene() As clsZWScene
        'This property was added in v2.0.1.0
        '  It's designed to be a slave to the new DBZWScenes.xml file.  The XML class has been updated so that at any
        '  given time only a single instance of the scene has only one memory space in the plugin, then this property
        '  gets it to us, and on the Set side, file handling is thereafter taken care of automatically.
        '  
        '  This property also handles the housekeeping activity of creating a ManualScene for the device if none is
        '  there yet.
        Get
            ' Devices without a valid reference (below 1) never get a scene.
            If dvRef < 1 Then Return Nothing
            While True
                If mvarScene Is Nothing Then
                    'Need to get it
                    Dim net As clsZWNetwork_V3dot0 = Nothing
                    Try
                        net = GetNet()
                    Catch
                        net = Nothing
                    End Try
                    ' Without a network, or a network with no gZWave, nothing is created or
                    ' cached, and the next read tries again.
                    If net Is Nothing Then Return Nothing
                    If net.gZWave Is Nothing Then Return Nothing
                    ' A blank name falls back to this device's manual scene name, so every device
                    ' with a network ends up linked to at least its manual scene.
                    If String.IsNullOrEmpty(SceneName.Trim) Then SceneName = "ManualScene_" & dvRef.ToString
                    Try
                        mvarScene = net.Scene_Get(SceneName)
                    Catch
                        mvarScene = Nothing
                    End Try
                    If mvarScene IsNot Nothing Then
                        Exit While
                    Else
                        ' A missing manual scene is created for this HomeID and registered with
                        ' the network. It is saved through DoDBConfigItem only when Scene_Add
                        ' returns True, but the new object is cached and returned either way.
                        If SceneName.StartsWith("ManualScene_") Then
                            'need to create a new one, they were told to keep their hands off the name.
                            mvarScene = New clsZWScene(Me.HomeIDRaw)
                            mvarScene.SceneName = SceneName
                            If net.Scene_Add(mvarScene) Then
                                DoDBConfigItem(Util.DBDoWhat.SaveZWScene, mvarScene, 0)
                            End If
                            Exit While
                        Else
                            ' A named, non-manual scene that the network does not know yields
                            ' Nothing, and nothing is cached.
                            Return Nothing
                        End If
                    End If
                Else
                    'See if they are the same
                    If mvarScene.SceneName = SceneName Then
                        'Great, they are the same, so we can just pass this back
                        Exit While
                    Else
                        'name has changed
                        mvarScene = Nothing
                    End If
                End If
            End While
            Return mvarScene
        End Get
        Set(ByVal value As clsZWScene)
            Dim net As clsZWNetwork_V3dot0 = Nothing
            ' Clearing with Nothing empties both the name and the cache. This early exit applies
            ' only when dvRef is positive.
            If value Is Nothing And dvRef > 0 Then
                mvarScene = Nothing
                SceneName = ""
                Exit Property
            End If
            'Does setting this property involve setting it in another Z-Wave network
            '  (across which a Scene cannot share)?
            If value.HomeID <> HomeID Then
                Throw New Exception("Scene property of ZWData was attempted to be set to a scene with a different HomeID than ZWData's HomeID.  You can't do that.")
            End If
            'Set the Name
            SceneName = value.SceneName
            ' The cache is dropped so that the object stored afterwards is the network's own
            ' instance with that name, not the passed-in value.
            mvarScene = Nothing
            'If this device is a parent, then we were passed a scene as a Manual Scene.  We just need to
            '  keep it that way regardless of what name it has.  We check names below to make sure, so no mayhem results.

            'Now we need to handle setting the external value...
            Try
                net = GetNet()
            Catch
                net = Nothing
            End Try
            If net Is Nothing Then Exit Property
            'We need to make sure that the scene being pointed to by us is the scene 
            '  pointed to by the network.
            mvarScene = net.Scene_Get(SceneName)
            If mvarScene Is Nothing Then
                Exit Property
            Else
                ' A manual scene named for another device is moved to this device. The old name is
                ' removed from the network and deleted from the database, then the scene is
                ' renamed ManualScene_ plus dvRef, re-added and saved. For dvRef 42 and a scene
                ' named ManualScene_7, the result is ManualScene_42.
                If mvarScene.IsManual Then
                    If mvarScene.SceneName <> "ManualScene_" & dvRef.ToString Then
                        'need to delete it.
                        Try
                            If net.Scene_Exists(mvarScene.SceneName) Then net.Scene_Remove(mvarScene.SceneName)
                            DoDBConfigItem(Util.DBDoWhat.DeleteZWScene, mvarScene, 0)
                        Catch
                        End Try
                        mvarScene.SceneName = "ManualScene_" & dvRef.ToString
                        SceneName = mvarScene.SceneName
                        Try
                            If net.Scene_Add(mvarScene) Then
                                DoDBConfigItem(Util.DBDoWhat.SaveZWScene, mvarScene, 0)
                            End If
                        Catch
                        End Try
                    End If
                End If
                Try
                    ' Every successful set finishes by replacing the network's entry with this
                    ' scene object and saving it. For a renamed manual scene this repeats the add
                    ' and save just done; all errors are swallowed.
                    If net.Scene_Exists(mvarScene.SceneName) Then net.Scene_Remove(mvarScene.SceneName)
                    net.Scene_Add(mvarScene)
                    DoDBConfigItem(Util.DBDoWhat.SaveZWScene, mvarScene, 0)
                Catch
                End Try
            End If
        End Set
    End Property

    ''' <summary>
    ''' Resolves the network from the raw HomeID bytes and turns any exception into Nothing, so
    ''' callers only have to check for Nothing.
    ''' </summary>
    Private Function GetNet() As clsZWNetwork_V3dot0
        Dim Net As clsZWNetwork_V3dot0 = Nothing
        Try
            Net = DM.Network_Get(Me.HomeIDRaw)
        Catch
            Net = Nothing
        End Try
        Return Net
    End Function

#End Region

    Public Climate_Control_Setback As Byte

#Region "ccs"
    'These are only used in ccs
    Dim mvarSomeType As Byte        'I use this one a lot
    ''' <summary>
    ''' Shared storage for the type byte: ccs_Type and the notification members all read and write
    ''' mvarSomeType.
    ''' </summary>
    Public Property ccs_Type() As Byte  'local copy
        Get
            ccs_Type = mvarSomeType
        End Get
        Set(ByVal Value As Byte)
            If mvarSomeType = Value Then
            Else
            End If
            mvarSomeType = Value
        End Set
    End Property
    Dim mvarSomeSubType As Byte
    Public Property ccs_SubType() As Byte   'local copy
        Get
            ccs_SubType = mvarSomeSubType
        End Get
        Set(ByVal Value As Byte)
            If mvarSomeSubType = Value Then
            Else
            End If
            mvarSomeSubType = Value
        End Set
    End Property
    Dim mvarSomeScale As Byte
    Public Property ccs_Scale() As Byte  'local copy
        Get
            ccs_Scale = mvarSomeScale
        End Get
        Set(ByVal Value As Byte)
            If mvarSomeScale = Value Then
            Else
            End If
            mvarSomeScale = Value
        End Set
    End Property
    Dim mvarScaleSet As Boolean = False
    ''' <summary>
    ''' Plain flag with no link to ccs_Scale in this class; setting the scale does not set it.
    ''' </summary>
    Public Property ScaleSet() As Boolean  'local copy
        Get
            ScaleSet = mvarScaleSet
        End Get
        Set(ByVal Value As Boolean)
            mvarScaleSet = Value
        End Set
    End Property

    ''' <summary>
    ''' Event types for the notification type held in mvarSomeType. It is Nothing until set and may
    ''' legitimately be an empty list.
    ''' </summary>
    Dim mvarNET As List(Of Byte)             'local copy
    ''' <summary>
    ''' Default indexed write-only property, so obj(type) = bytes assigns through it. Nothing clears
    ''' the list, and an empty array stores an empty list without checking or changing the type.
    ''' </summary>
    Default Public WriteOnly Property Set_Notification_Event_Types(ByVal Notification_Type As ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE) As Byte()
        Set(ByVal value As Byte())
            If value Is Nothing Then
                mvarNET = Nothing
                Exit Property
            ElseIf value.Length = 0 Then
                mvarNET = New List(Of Byte)
                Exit Property
            Else
                ' In VB, comparing a Byte with Nothing compares it with 0, so the guard applies
                ' only once a non-zero type is stored. If type A is stored, assigning events under
                ' type B is ignored; once the type matches or is 0, it is stored and the list is
                ' replaced by a copy of the bytes.
                If Not mvarSomeType = Nothing Then
                    If Not mvarSomeType = CType(Notification_Type, Byte) Then
                        Exit Property
                    End If
                End If
                mvarSomeType = Notification_Type
                mvarNET = New List(Of Byte)
                mvarNET.InsertRange(0, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns Nothing when the stored type is 0 or not a defined notification type; otherwise it
    ''' returns the internal list itself, which can still be Nothing.
    ''' </summary>
    Public ReadOnly Property Notification_Event_Types() As List(Of Byte)
        Get
            If ccs_Type = Nothing Then
                Return Nothing
            Else
                Dim NotificationType As ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE = CType(ccs_Type, ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE)
                If Not System.Enum.IsDefined(GetType(ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE), NotificationType) Then
                    'not known
                    Return Nothing
                Else
                    Return mvarNET
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' Turns an event byte into text for the stored notification type. It casts the byte to that
    ''' type's event enum and drops any _DATA suffix and underscores from the member name, so a name
    ''' such as A_B_DATA is returned as A B.
    ''' </summary>
    Public ReadOnly Property Notification_Event(ByVal Event_Type As Byte) As String
        Get
            ' A type of 0 or an undefined type gives an invalid-type message that still carries
            ' the event number.
            If mvarSomeType = Nothing Then Return "Notification Type Invalid, Event=" & Event_Type.ToString
            Dim NotificationType As ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE = CType(mvarSomeType, ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE)
            If Not System.Enum.IsDefined(GetType(ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE), NotificationType) Then
                'not known
                Return "Notification Type Invalid, Event=" & Event_Type.ToString
            End If
            Select Case NotificationType
                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.First
                    Return "First Event=" & Event_Type.ToString
                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Reserved
                    Return "Notification Type Invalid, Event=" & Event_Type.ToString
                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Access_Control
                    ' When the byte is not a defined member of the event enum, ToString gives the
                    ' number itself, so the text is just that number.
                    Return CType(Event_Type, ZW_ConstantsEnums.NOTIFICATION_EVENT_ACCESS_CONTROL).ToString.Replace("_DATA", "").Replace("_", " ")
                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Appliance
                    Return CType(Event_Type, ZW_ConstantsEnums.NOTIFICATION_EVENT_APPLIANCE).ToString.Replace("_DATA", "").Replace("_", " ")
                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Clock
                    Return CType(Event_Type, ZW_ConstantsEnums.NOTIFICATION_EVENT_CLOCK).ToString.Replace("_DATA", "").Replace("_", " ")
                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.CO
                    Return CType(Event_Type, ZW_ConstantsEnums.NOTIFICATION_EVENT_CO_ALARM).ToString.Replace("_DATA", "").Replace("_", " ")
                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.CO2
                    Return CType(Event_Type, ZW_ConstantsEnums.NOTIFICATION_EVENT_CO2_ALARM).ToString.Replace("_DATA", "").Replace("_", " ")
                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Emergency
                    Return CType(Event_Type, ZW_ConstantsEnums.NOTIFICATION_EVENT_EMERGENCY_ALARM).ToString.Replace("_DATA", "").Replace("_", " ")
                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.First
                    Return "First=" & Event_Type.ToString
                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Heat
                    Return CType(Event_Type, ZW_ConstantsEnums.NOTIFICATION_EVENT_HEAT_ALARM).ToString.Replace("_DATA", "").Replace("_", " ")
                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Home_Health
                    Return CType(Event_Type, ZW_ConstantsEnums.NOTIFICATION_EVENT_HOME_HEALTH).ToString.Replace("_DATA", "").Replace("_", " ")
                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Home_Security
                    Return CType(Event_Type, ZW_ConstantsEnums.NOTIFICATION_EVENT_HOME_SECURITY).ToString.Replace("_DATA", "").Replace("_", " ")
                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Power_Management
                    Return CType(Event_Type, ZW_ConstantsEnums.NOTIFICATION_EVENT_POWER_MANAGEMENT).ToString.Replace("_DATA", "").Replace("_", " ")
                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Smoke
                    Return CType(Event_Type, ZW_ConstantsEnums.NOTIFICATION_EVENT_SMOKE_ALARM).ToString.Replace("_DATA", "").Replace("_", " ")
                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.System
                    Return CType(Event_Type, ZW_ConstantsEnums.NOTIFICATION_EVENT_SYSTEM).ToString.Replace("_DATA", "").Replace("_", " ")
                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Water
                    Return CType(Event_Type, ZW_ConstantsEnums.NOTIFICATION_EVENT_WATER_ALARM).ToString.Replace("_DATA", "").Replace("_", " ")
                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Siren
                    Return CType(Event_Type, ZW_ConstantsEnums.NOTIFICATION_EVENT_SIREN).ToString.Replace("_DATA", "").Replace("_", " ")
                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Water_Valve
                    Return CType(Event_Type, ZW_ConstantsEnums.NOTIFICATION_EVENT_WATER_VALVE).ToString.Replace("_DATA", "").Replace("_", " ")
                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Weather_Alarm
                    Return CType(Event_Type, ZW_ConstantsEnums.NOTIFICATION_EVENT_WEATHER_ALARM).ToString.Replace("_DATA", "").Replace("_", " ")
                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Irrigation
                    Return CType(Event_Type, ZW_ConstantsEnums.NOTIFICATION_EVENT_IRRIGATION).ToString.Replace("_DATA", "").Replace("_", " ")
                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Gas_Alarm
                    Return CType(Event_Type, ZW_ConstantsEnums.NOTIFICATION_EVENT_GAS_ALARM).ToString.Replace("_DATA", "").Replace("_", " ")
                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Pest_Control
                    Return CType(Event_Type, ZW_ConstantsEnums.NOTIFICATION_EVENT_PEST_CONTROL).ToString.Replace("_DATA", "").Replace("_", " ")
                Case Else
                    Return "Unknown Notification Type, Event is " & Event_Type.ToString
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Reports whether the event's enum member name ends in _DATA, the same suffix that
    ''' Notification_Event strips. A type of 0, an undefined type or an event byte with no member
    ''' gives False.
    ''' </summary>
    Public ReadOnly Property Notification_Event_More_Data(ByVal Event_Type As Byte) As Boolean
        Get
            If mvarSomeType = Nothing Then Return False
            Dim NotificationType As ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE = CType(mvarSomeType, ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE)
            If Not System.Enum.IsDefined(GetType(ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE), NotificationType) Then
                'not known
                Return False
            End If
            Select Case NotificationType
                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.First
                    Return False
                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Reserved
                    Return False
                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Access_Control
                    Return CType(Event_Type, ZW_ConstantsEnums.NOTIFICATION_EVENT_ACCESS_CONTROL).ToString.ToUpper.EndsWith("_DATA")
                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Appliance
                    Return CType(Event_Type, ZW_ConstantsEnums.NOTIFICATION_EVENT_APPLIANCE).ToString.ToUpper.EndsWith("_DATA")
                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Clock
                    Return CType(Event_Type, ZW_ConstantsEnums.NOTIFICATION_EVENT_CLOCK).ToString.ToUpper.EndsWith("_DATA")
                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.CO
                    Return CType(Event_Type, ZW_ConstantsEnums.NOTIFICATION_EVENT_CO_ALARM).ToString.ToUpper.EndsWith("_DATA")
                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.CO2
                    Return CType(Event_Type, ZW_ConstantsEnums.NOTIFICATION_EVENT_CO2_ALARM).ToString.ToUpper.EndsWith("_DATA")
                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Emergency
                    Return CType(Event_Type, ZW_ConstantsEnums.NOTIFICATION_EVENT_EMERGENCY_ALARM).ToString.ToUpper.EndsWith("_DATA")
                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Heat
                    Return CType(Event_Type, ZW_ConstantsEnums.NOTIFICATION_EVENT_HEAT_ALARM).ToString.ToUpper.EndsWith("_DATA")
                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Home_Health
                    Return CType(Event_Type, ZW_ConstantsEnums.NOTIFICATION_EVENT_HOME_HEALTH).ToString.ToUpper.EndsWith("_DATA")
                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Home_Security
                    Return CType(Event_Type, ZW_ConstantsEnums.NOTIFICATION_EVENT_HOME_SECURITY).ToString.ToUpper.EndsWith("_DATA")
                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Power_Management
                    Return CType(Event_Type, ZW_ConstantsEnums.NOTIFICATION_EVENT_POWER_MANAGEMENT).ToString.ToUpper.EndsWith("_DATA")
                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Smoke
                    Return CType(Event_Type, ZW_ConstantsEnums.NOTIFICATION_EVENT_SMOKE_ALARM).ToString.ToUpper.EndsWith("_DATA")
                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.System
                    Return CType(Event_Type, ZW_ConstantsEnums.NOTIFICATION_EVENT_SYSTEM).ToString.ToUpper.EndsWith("_DATA")
                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Water
                    Return CType(Event_Type, ZW_ConstantsEnums.NOTIFICATION_EVENT_WATER_ALARM).ToString.ToUpper.EndsWith("_DATA")
                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Siren
                    Return CType(Event_Type, ZW_ConstantsEnums.NOTIFICATION_EVENT_SIREN).ToString.ToUpper.EndsWith("_DATA")
                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Water_Valve
                    Return CType(Event_Type, ZW_ConstantsEnums.NOTIFICATION_EVENT_WATER_VALVE).ToString.ToUpper.EndsWith("_DATA")
                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Weather_Alarm
                    Return CType(Event_Type, ZW_ConstantsEnums.NOTIFICATION_EVENT_WEATHER_ALARM).ToString.ToUpper.EndsWith("_DATA")
                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Irrigation
                    Return CType(Event_Type, ZW_ConstantsEnums.NOTIFICATION_EVENT_IRRIGATION).ToString.ToUpper.EndsWith("_DATA")
                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Gas_Alarm
                    Return CType(Event_Type, ZW_ConstantsEnums.NOTIFICATION_EVENT_GAS_ALARM).ToString.ToUpper.EndsWith("_DATA")
                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Pest_Control
                    Return CType(Event_Type, ZW_ConstantsEnums.NOTIFICATION_EVENT_PEST_CONTROL).ToString.ToUpper.EndsWith("_DATA")
                Case Else
                    Return False
            End Select
        End Get
    End Property
#End Region

#Region "Sensor MultiLevel"
    ''' <summary>
    ''' Public array with no logic here; it is Nothing until assigned.
    ''' </summary>
    Public Sensor_Multilevel_Types() As ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type
#End Region

#Region "Sensor_Alarm"
    Public Sensor_Alarm_Types() As ZW_ConstantsEnums.ZW_SENSOR_ALARM_TYPES
#End Region

#Region "AV Commands"
    Dim mvarSimpleAVCommands As List(Of UShort) = Nothing
    ''' <summary>
    ''' Checks a command against the support array. The non-zero entries are copied into a cached
    ''' list the first time, and the list is rebuilt only while it is Nothing or empty, so later
    ''' changes to Support_UShort are not seen once the list has entries.
    ''' </summary>
    Public Function SimpleAVCommandSupported(ByVal Cmd As UShort) As Boolean
        If mvarSupport Is Nothing Then Return False
        If mvarSupport.Length < 1 Then Return False
        If mvarSimpleAVCommands Is Nothing OrElse mvarSimpleAVCommands.Count = 0 Then
            mvarSimpleAVCommands = New List(Of UShort)
            For Each B As UShort In mvarSupport
                ' Zero entries are skipped, so asking for command 0 returns False even when the
                ' support array contains 0.
                If B < 1 Then Continue For
                Try
                    mvarSimpleAVCommands.Add(B)
                Catch
                End Try
            Next B
        End If
        Return mvarSimpleAVCommands.Contains(Cmd)
    End Function
#End Region


    Dim mvarSupport() As UShort
    ''' <summary>
    ''' Returns and stores the array reference itself, so changing elements of the result changes
    ''' the stored support data.
    ''' </summary>
    Public Property Support_UShort() As UShort()    'local copy
        Get
            Return (mvarSupport)
        End Get
        Set(ByVal Value As UShort())
            mvarSupport = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns a new Byte array built element by element, so edits to the result are not stored. An
    ''' entry above 255 makes CByte throw OverflowException; for example, {5, 300} fails rather than
    ''' returning two bytes.
    ''' </summary>
    Public Property Support_Byte() As Byte()    'local copy
        Get
            Dim Temp As Byte() = Nothing
            If mvarSupport Is Nothing Then Return Temp
            If mvarSupport.Length < 1 Then Return Temp
            Dim DataList As New List(Of Byte)
            For I As Integer = 0 To mvarSupport.Length - 1
                DataList.Add(CByte(mvarSupport(I)))
            Next I
            Return DataList.ToArray

        End Get
        Set(ByVal Value As Byte())
            ' Nothing and an empty array are both stored as Nothing, so Support_Byte and
            ' Support_UShort then read back as Nothing, not as an empty array.
            If Value Is Nothing Then
                mvarSupport = Nothing
            Else
                If Value.Length < 1 Then
                    mvarSupport = Nothing
                Else
                    Dim tempList As New List(Of UShort)
                    For i As Integer = 0 To Value.Length - 1
                        ' Each byte is widened to UShort, so {5, 7} is stored as UShort {5, 7} and
                        ' reads back unchanged through Support_Byte.
                        tempList.Add(CType(Value(i), UShort))
                    Next i
                    mvarSupport = tempList.ToArray
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' NonSerialized, so it is Nothing after the object is loaded, and MyNetwork fetches it again.
    ''' </summary>
    <NonSerialized()> Private mvarZWNet As clsZWNetwork_V3dot0 = Nothing  'local copy
    ''' <summary>
    ''' Reuses the cached network only while its HomeID string still matches this object's HomeID,
    ''' and otherwise fetches it through DM.Network_Get_30 by the string. GetNet uses a different
    ''' lookup that goes by the raw bytes.
    ''' </summary>
    Private Function MyNetwork() As clsZWNetwork_V3dot0
        If Not mvarZWNet Is Nothing Then
            If mvarZWNet.HomeID = HomeID Then
                Return mvarZWNet
            End If
        End If
        mvarZWNet = DM.Network_Get_30(HomeID)
        Return mvarZWNet
    End Function

#Region "Alarm Type"
    ''' <summary>
    ''' Assigned and read elsewhere; it is Nothing until then.
    ''' </summary>
    Friend Alarm_Types As ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE() = Nothing
#End Region

#Region "Scale Text"
    Friend ScaleText As String = ""
#End Region

    ''' <summary>
    ''' Sets the stored node ID to 0. When dvRef is positive, the next RootNodeID read can restore
    ''' it from the device manager.
    ''' </summary>
    Friend Sub SetNonNode()
        mvarNodeID = 0
    End Sub

    ''' <summary>
    ''' Re-homes this data onto another root. HomeID bytes and node ID are copied from Root, and a
    ''' Nothing root leaves both unchanged and returns False. The cached network, scene and
    ''' relationship are not touched.
    ''' </summary>
    Friend Function SetToNode(ByRef Root As clsZWaveRoot_3dot0) As Boolean
        If Root Is Nothing Then Return False
        mvarHomeIDRaw = Root.HomeIDRaw
        mvarNodeID = Root.NodeID
        Return True
    End Function

    Friend AdditionalDisplayData As String()

    ''' <summary>
    ''' Both checks throw before any field is set, so every constructed instance has a root's HomeID
    ''' and node ID and a device reference of at least 1.
    ''' </summary>
    Public Sub New(ByRef Root As clsZWaveRoot_3dot0, ByVal dvRefIN As Integer)
        If Root Is Nothing Then Throw New Exception("Initializing ZWData requires a reference to the Root Node object.")
        If dvRefIN < 1 Then Throw New Exception("Initializing ZWData requires a HomeSeer device reference ID.")
        dvRef = dvRefIN
        mvarHomeIDRaw = Root.HomeIDRaw
        mvarNodeID = Root.NodeID
        ' Always true after the check above, so a new instance starts with Not_Set instead of the
        ' -1 sentinel. PARENT and CHILD then return False without asking HomeSeer until
        ' Relationship is assigned.
        If dvRef > 0 Then
            mvarRelationship = eRelationship.Not_Set
        End If

    End Sub

#Region "Level Change"
    ''' <summary>
    ''' Level-change state fields that this class stores but never reads; the code that starts and
    ''' stops level changes sets and reads them.
    ''' </summary>
    Public LevelChangeStart As Date
    Public LevelChangeDecrease As Boolean
    Public LevelChangeStartLevel As Integer
    Public LevelChangeIgnoreStart As Boolean = True     'only used for slider logic... if true, then just fine the start, don't reverse
    Public LevelChangeStartLevelOption50 As Boolean = True    'only for ChangePlug... will change with each start command

#End Region

    ''' <summary>
    ''' Initialized to &amp;HFF and to 1; this class does not read or change either value after
    ''' construction.
    ''' </summary>
    Public DimmingDuration As Byte = &HFF
    Public SimpleAVSeqNumber As Byte = &H1

End Class

' Stores the Z-Wave data attached to one HomeSeer device reference: the root node link (raw home
' ID bytes and node ID), the command class with its version and instance, manufacturer data,
' polling settings, scene membership, notification event lists, supported-class checks and
' associations. Many members fetch live values on demand through DM or hs, using dvRef or the home
' ID, and cache the result in private fields. The constructor needs a root object and a positive
' reference, which seed the home ID, the node ID and the relationship. The home ID then keys every
' network lookup behind the class checks, Node_Type and the Scene property. The class is
' serializable, but the cached network object is left out and re-fetched by MyNetwork after
' loading.
Imports Zensys.ZWave
Imports HomeSeerAPI
Imports Classes = Scheduler.Classes

''' <summary>
''' Marked Serializable so the whole object, including its private caches apart from mvarZWNet, can
''' be persisted and restored as one unit.
''' </summary>
<Serializable()> Friend Class clsZWaveDataV2dot2
    ''' <summary>
    ''' Device reference this data belongs to; every DM.Device_Get and hs.GetDeviceByRef lookup uses
    ''' it, and a value below 1 makes Scene return Nothing and RootNodeID skip its refresh.
    ''' </summary>
    Public dvRef As Integer
    Friend Dirty As Boolean = False

    ''' <summary>
    ''' -1 means "not looked up yet": PARENT and CHILD query hs only while the field holds -1, and
    ''' the constructor replaces it with Not_Set.
    ''' </summary>
    Private mvarRelationship As Enums.eRelationship = -1
    ''' <summary>
    ''' Four raw home ID bytes, copied from the root in the constructor or SetToNode, then used for
    ''' network lookups and for new clsZWScene objects.
    ''' </summary>
    Private mvarHomeIDRaw(3) As Byte


    ''' <summary>
    ''' Fixed format number for this data class, independent of any stored field.
    ''' </summary>
    Public ReadOnly Property Version As Double
        Get
            Return 2.2
        End Get
    End Property

    ''' <summary>
    ''' Resolves the relationship lazily from hs the first time, then returns True for Parent_Root
    ''' or Standalone. If hs is Nothing or the device can't be found, the field stays -1, the result
    ''' is False, and the next call tries the lookup again.
    ''' </summary>
    Public ReadOnly Property PARENT As Boolean
        Get
            If mvarRelationship = -1 Then
                If hs IsNot Nothing Then
                    Dim tDevice As Classes.DeviceClass = Nothing
                    ' Any exception from the lookup is treated the same as "no such device".
                    Try
                        tDevice = hs.GetDeviceByRef(dvRef)
                    Catch xERR As Exception
                        tDevice = Nothing
                    End Try
                    If tDevice IsNot Nothing Then
                        ' Once cached, the relationship is no longer re-read from hs, so later
                        ' changes made there are only seen here if they arrive through the
                        ' Relationship setter.
                        mvarRelationship = tDevice.Relationship(hs)
                    End If
                End If
            End If
            If mvarRelationship = Enums.eRelationship.Parent_Root Then Return True
            If mvarRelationship = Enums.eRelationship.Standalone Then Return True
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Uses the same lazy lookup as PARENT but is True only for Child; because the two properties
    ''' test disjoint values, a device is never both PARENT and CHILD.
    ''' </summary>
    Public ReadOnly Property CHILD As Boolean
        Get
            If hs IsNot Nothing Then
                If mvarRelationship = -1 Then
                    Dim tDevice As Classes.DeviceClass = Nothing
                    Try
                        tDevice = hs.GetDeviceByRef(dvRef)
                    Catch xERR As Exception
                        tDevice = Nothing
                    End Try
                    If tDevice IsNot Nothing Then
                        mvarRelationship = tDevice.Relationship(hs)
                    End If
                End If
            End If
            If mvarRelationship = Enums.eRelationship.Child Then Return True
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Returns the cached value as it stands, without a lookup, so callers can see -1 or Not_Set.
    ''' </summary>
    Friend ReadOnly Property mvRelate As Enums.eRelationship
        Get
            Return mvarRelationship
        End Get
    End Property

    ''' <summary>
    ''' Updates the cache before touching hs, so PARENT and CHILD reflect the new value even when hs
    ''' is Nothing; with hs present the value is also written to the device's Relationship property.
    ''' </summary>
    Public WriteOnly Property Relationship As Enums.eRelationship
        Set(ByVal value As Enums.eRelationship)
            mvarRelationship = value
            If hs Is Nothing Then Exit Property
            hs.DeviceProperty_Int(dvRef, Enums.eDeviceProperty.Relationship, mvarRelationship)
        End Set
    End Property

    ''' <summary>
    ''' False when the array is missing or each of its four bytes is zero, True otherwise.
    ''' </summary>
    Private Function ValidHomeID() As Boolean
        If mvarHomeIDRaw Is Nothing Then Return False
        If mvarHomeIDRaw(0) = 0 And mvarHomeIDRaw(1) = 0 And mvarHomeIDRaw(2) = 0 And mvarHomeIDRaw(3) = 0 Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Cached node ID; set by the constructor, SetToNode and SetNonNode, and refreshed by
    ''' RootNodeID and Node_Type.
    ''' </summary>
    Private mvarNodeID As Byte

    ''' <summary>
    ''' Re-reads Node_ID from the device each call when dvRef &gt; 0; any failure or missing device
    ''' leaves the last cached value, so the result falls back to the node ID seeded from the root.
    ''' </summary>
    Friend ReadOnly Property RootNodeID() As Byte
        Get
            If dvRef > 0 Then
                Try
                    Dim tDevice As clsZWaveDevice = Nothing
                    Try
                        tDevice = DM.Device_Get(dvRef)
                    Catch exx As Exception
                        tDevice = Nothing
                    End Try
                    If tDevice IsNot Nothing Then
                        mvarNodeID = tDevice.Node_ID
                    End If
                Catch
                End Try
            End If
            Return mvarNodeID
        End Get
    End Property

    ''' <summary>
    ''' Hands out the internal array itself, so writing into the returned bytes changes this
    ''' object's home ID.
    ''' </summary>
    Friend ReadOnly Property HomeIDRaw As Byte()
        Get
            Return mvarHomeIDRaw
        End Get
    End Property

    ''' <summary>
    ''' Text form of the raw bytes; compared against network home IDs in MyNetwork and in the Scene
    ''' setter.
    ''' </summary>
    Friend ReadOnly Property HomeID As String
        Get
            Return HomeIDRawToString(mvarHomeIDRaw)
        End Get
    End Property

    Public CCBasic As Boolean = False

    ''' <summary>
    ''' Stored as an Integer and exposed as the Types enum. Assigning a different class resets
    ''' CommandClass_Version to 0, so a version learned for the old class is not kept: with class
    ''' 0x25 at version 2, setting 0x26 gives version 0, while setting 0x25 again keeps 2.
    ''' </summary>
    Public Property CommandClass As Zensys.ZWave.CommandClasses.Types
        Get
            Return CByte(mvarCommandClass)
        End Get
        Set(value As Zensys.ZWave.CommandClasses.Types)
            If CByte(value) <> mvarCommandClass Then
                CommandClass_Version = 0
            End If
            mvarCommandClass = CByte(value)
        End Set
    End Property

    Public GotCCVersion As Boolean = False 'used for automatic query of CC versions
    Private mvarCommandClass As Integer
    Private mvarCommandClass_Version As Byte
    ''' <summary>
    ''' Plain stored version byte; the only automatic change is the reset to 0 made by the
    ''' CommandClass setter.
    ''' </summary>
    Public Property CommandClass_Version As Byte
        Get
            Return mvarCommandClass_Version
        End Get
        Set(value As Byte)
            If value <> mvarCommandClass_Version Then
            End If
            mvarCommandClass_Version = value
        End Set
    End Property

    Private mvarCommandClass_Instance As Integer
    Public Property CommandClass_Instance As Integer
        Get
            Return mvarCommandClass_Instance
        End Get
        Set(value As Integer)
            If mvarCommandClass_Instance <> value Then

            End If
            mvarCommandClass_Instance = value
        End Set
    End Property

    Private mvarNeighborInfo() As Byte
    ''' <summary>
    ''' Starts at Date.MinValue; the Neighbor_Info setter does not touch it, so callers that store
    ''' new neighbor bytes must set the timestamp themselves.
    ''' </summary>
    Friend Neighbor_Info_Updated As Date = Date.MinValue
    ''' <summary>
    ''' Raw neighbor bytes, stored and returned as the same array with no validation.
    ''' </summary>
    Public Property Neighbor_Info() As Byte()
        Get
            Return mvarNeighborInfo
        End Get
        Set(ByVal value() As Byte)
            mvarNeighborInfo = value
        End Set
    End Property

    Private mvarMeterSupport As clsMETER_SUPPORTED = Nothing

    Public Meter_Energy_Rate As Single 'this is for how the device is charged for energy
    ' it is used in the calculations for Utility Values.
    Public Property Meter_Support_Obj() As clsMETER_SUPPORTED
        Get
            Return mvarMeterSupport
        End Get
        Set(ByVal value As clsMETER_SUPPORTED)
            mvarMeterSupport = value
        End Set
    End Property

    Private mvarMFGID As Integer
    Public Property Manufacturer_ID As Integer
        Get
            Return mvarMFGID
        End Get
        Set(value As Integer)
            mvarMFGID = value
        End Set
    End Property

    Private mvarProdID As UInt16
    Public Property Manufacturer_Prod_ID As UInt16
        Get
            Return mvarProdID
        End Get
        Set(value As UInt16)
            mvarProdID = value
        End Set
    End Property
    Private mvarProdType As UInt16
    Public Property Manufacturer_Prod_Type As UInt16
        Get
            Return mvarProdType
        End Get
        Set(value As UInt16)
            mvarProdType = value
        End Set
    End Property

    ''' <summary>
    ''' Node_Version never returns Nothing: both the getter and the setter swap Nothing for "".
    ''' </summary>
    Private mvarZWave_Node_Version As String = ""
    Public Property Node_Version As String
        Get
            If mvarZWave_Node_Version Is Nothing Then
                mvarZWave_Node_Version = ""
            End If
            Return mvarZWave_Node_Version
        End Get
        Set(value As String)
            If value Is Nothing Then
                mvarZWave_Node_Version = ""
            Else
                mvarZWave_Node_Version = value
            End If

        End Set
    End Property

    Friend Node_Name_Retrieved As String = ""
    Friend Node_Location_Retrieved As String = ""

    ''' <summary>
    ''' Returns the root node's GenericType from the network for this device's node, or 0 when the
    ''' device, the network or the root entry is missing. The node ID is refreshed only when
    ''' ValidNode accepts it; otherwise the cached value is used. An exception from DM.Device_Get
    ''' here is not caught and reaches the caller.
    ''' </summary>
    Public ReadOnly Property Node_Type() As Zensys.ZWave.GenericDevices.Types
        Get
            Dim tDevice As clsZWaveDevice = Nothing
            tDevice = DM.Device_Get(dvRef)
            If tDevice Is Nothing Then Return 0
            If ValidNode(tDevice.Node_ID) Then mvarNodeID = tDevice.Node_ID
            Dim tNetwork As clsZWNetwork_V3dot0 = Nothing
            tNetwork = DM.Network_Get_30(HomeID)
            If tNetwork IsNot Nothing Then
                If tNetwork.ZWRoot(mvarNodeID) IsNot Nothing Then
                    Return tNetwork.ZWRoot(mvarNodeID).GenericType
                Else
                    Return 0
                End If 'return generic type of root
            End If
            Return 0
        End Get
    End Property


    Private mvarPollrate As Integer = 0
    Public PollCounter As Integer 'How far along are we in checking for poll timeout
    Public Poll_Failures As Integer 'How many times has the node failed to respond to a value inquiry by the system

    ''' <summary>
    ''' Negative rates are clamped to 0, so setting -5 stores 0.
    ''' </summary>
    Public Property PollRate() As Integer
        Get
            Return mvarPollrate
        End Get
        Set(ByVal value As Integer)
            If value < 0 Then value = 0
            mvarPollrate = value
        End Set
    End Property

    Private mvarPollChanges As List(Of Class_NoObfuscation.PollChange)
    ''' <summary>
    ''' Never returns Nothing: the list is created on first read, and assigning Nothing replaces it
    ''' with an empty list.
    ''' </summary>
    Public Property PollChanges() As List(Of Class_NoObfuscation.PollChange)
        Get
            If mvarPollChanges Is Nothing Then
                mvarPollChanges = New List(Of Class_NoObfuscation.PollChange)
            End If
            Return mvarPollChanges
        End Get
        Set(value As List(Of Class_NoObfuscation.PollChange))
            mvarPollChanges = value
            If mvarPollChanges Is Nothing Then
                mvarPollChanges = New List(Of Class_NoObfuscation.PollChange)
            End If
        End Set
    End Property

    Friend User_Codes_Count As Integer
    Friend Door_Lock_Logging_Max_Records As Short

    Public Scene_Button As Byte

    ''' <summary>
    ''' Makes the device use its own default manual scene name, such as "ManualScene_42" for dvRef
    ''' 42. The SceneName setter does not drop the cached scene for a non-empty name, so the Scene
    ''' getter discards the old object later when it sees the name mismatch.
    ''' </summary>
    Friend Sub Scene_KeepManual()
        If SceneName = "ManualScene_" & dvRef.ToString Then Exit Sub
        SceneName = "ManualScene_" & dvRef.ToString
    End Sub

    ''' <summary>
    ''' Cached scene object; it is only valid while its SceneName equals mvarSceneName, and the
    ''' Scene getter enforces that.
    ''' </summary>
    Private mvarScene As clsZWScene = Nothing
    Private mvarSceneName As String = ""
    Friend Property SceneName As String
        Get
            If mvarSceneName Is Nothing Then
                mvarSceneName = ""
            End If
            Return mvarSceneName
        End Get
        Set(value As String)
            ' Nothing or whitespace-only input clears both the name and the cached scene; any
            ' other input is trimmed, so "  Porch " is stored as "Porch".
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
    ''' The complicated part of scenes is that when the user adds devices into the device group, there is no way to store
    ''' this information in the clsZWScene data for the scene because there is no reference to the device.  We need
    ''' to instead store the information here, inside the clsZWaveData object for each device that is a member.
    ''' Then we need to simulate and execute scenes for the implicit manual group here, but still want them to be named
    ''' and stored in the network object to access as if they were created by the user.
    ''' </summary>
    ''' <value>clsZWScene</value>
    ''' <returns>clsZWScene</returns>
    ''' <remarks></remarks>
    Public Property Scene As clsZWScene
        Get
            ' Scenes are only resolved for real device references; with dvRef below 1 the getter
            ' returns Nothing.
            If dvRef < 1 Then Return Nothing
            ' Runs at most two passes: a cached scene with a stale name is cleared on the first
            ' pass, and the second pass fetches or creates the scene by the current name and
            ' returns.
            Do
                If mvarScene Is Nothing Then
                    Dim tNet As clsZWNetwork_V3dot0 = Nothing
                    Try
                        tNet = GetNet()
                    Catch exx As Exception
                        tNet = Nothing
                    End Try
                    ' With no network or no gZWave the cache stays Nothing, so a later call tries
                    ' the whole lookup again.
                    If tNet Is Nothing Then Return Nothing 'no more
                    If tNet.gZWave Is Nothing Then Return Nothing
                    ' An empty name falls back to this device's default manual scene name, which
                    ' also makes the creation branch below reachable.
                    If String.IsNullOrEmpty(SceneName.Trim) Then SceneName = "ManualScene_" & dvRef.ToString
                    Try
                        mvarScene = tNet.Scene_Get(SceneName)
                    Catch ex As Exception
                        mvarScene = Nothing
                    End Try
                    If mvarScene IsNot Nothing Then Return mvarScene
                    'uh, no scene of this name exists yet so let's make a new one and add it to the HomeID's scenes.
                    'but only if it is a default manual scene.
                    If SceneName.StartsWith("ManualScene_") Then
                        mvarScene = New clsZWScene(HomeIDRaw)
                        mvarScene.SceneName = SceneName
                        ' The new scene is saved to the database only when the network accepts it,
                        ' but it is cached and returned even if Scene_Add fails.
                        If tNet.Scene_Add(mvarScene) Then
                            DoDBConfigItem(DBDoWhat.SaveZWScene, mvarScene, 0) 'save the new object
                        End If
                        Return mvarScene
                    Else
                        Return Nothing
                    End If
                Else
                    If mvarScene.SceneName = SceneName Then Return mvarScene
                    mvarScene = Nothing
                End If
            Loop
        End Get
        Set(value As clsZWScene)
            Dim tNet As clsZWNetwork_V3dot0 = Nothing
            ' Assigning Nothing clears both the cache and the name; this early exit applies only
            ' when dvRef is positive.
            If value Is Nothing And dvRef > 0 Then
                mvarScene = Nothing
                SceneName = ""
                Exit Property
            End If
            ' Home IDs are compared as text, and a mismatch raises an exception before any state
            ' is changed.
            If value.HomeID <> HomeID Then
                Throw New Exception("Scene property of ZWData was attempted to be set to a scene with a different HomeID than ZWData's HomeID.  You can't do that.")
            End If
            ' Only the name is taken from the assigned object; the SceneName setter trims it, and
            ' the object cached below is the network's instance with that name.
            SceneName = value.SceneName
            mvarScene = Nothing
            Try
                tNet = GetNet()
            Catch ex As Exception
                tNet = Nothing
            End Try
            If tNet Is Nothing Then Exit Property 'no more
            mvarScene = tNet.Scene_Get(SceneName)
            ' If the network has no scene by that name, the cache stays Nothing while SceneName
            ' keeps the new name, so the getter resolves or creates it later.
            If mvarScene Is Nothing Then Exit Property
            If mvarScene.IsManual Then
                ' A manual scene is always stored under this device's own name: for example,
                ' manual scene "ManualScene_17" assigned to device 42 is removed under its old
                ' name and re-added as "ManualScene_42".
                If mvarScene.SceneName = "ManualScene_" & dvRef.ToString Then
                    'good to go.
                Else
                    'we have to rename the scene dummy object, remove the default one from the network (delete it) and store "the other one" which really is the same thing, but renamed.
                    Try
                        ' Errors while removing the old entry are ignored so that the rename and
                        ' re-add still happen.
                        If tNet.Scene_Exists(mvarScene.SceneName) Then tNet.Scene_Remove(mvarScene.SceneName)
                        DoDBConfigItem(DBDoWhat.DeleteZWScene, mvarScene, 0)
                    Catch ex As Exception
                    End Try
                    mvarScene.SceneName = "ManualScene_" & dvRef.ToString
                    SceneName = mvarScene.SceneName
                    'whether it already exists or not, we want to add the scene to the network's object as the default "Manual" scene.
                    Try
                        If tNet.Scene_Add(mvarScene) Then DoDBConfigItem(DBDoWhat.SaveZWScene, mvarScene, 0)
                    Catch ex As Exception
                    End Try
                End If
            End If
            'this bit intended to cause the scene to overwrite whatever we had before regardless of it being a manual scene or not, and write it to the DB.
            Try
                ' Removing before adding makes the network hold this exact object under the name,
                ' replacing any earlier entry, and the database copy is then rewritten.
                If tNet.Scene_Exists(mvarScene.SceneName) Then tNet.Scene_Remove(mvarScene.SceneName)
                tNet.Scene_Add(mvarScene) 'force it to be added whether or not it is already there.
                DoDBConfigItem(DBDoWhat.SaveZWScene, mvarScene, 0)
            Catch ex As Exception
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Looks up the network by the raw home ID bytes and turns any exception into Nothing.
    ''' </summary>
    Private Function GetNet() As clsZWNetwork_V3dot0
        Dim tNet As clsZWNetwork_V3dot0 = Nothing
        Try
            tNet = DM.Network_Get(HomeIDRaw)
        Catch ex As Exception
            tNet = Nothing
        End Try
        Return tNet
    End Function

    Public Climate_Control_Setback As Byte

    ''' <summary>
    ''' Shared by ccs_Type and the notification members; a non-zero value is read as the
    ''' notification type that Set_Notification_Event_Types locks to.
    ''' </summary>
    Private mvarSomeType As Byte
    Public Property ccs_Type As Byte
        Get
            Return mvarSomeType
        End Get
        Set(value As Byte)
            If mvarSomeType <> value Then
            End If
            mvarSomeType = value
        End Set
    End Property

    Private mvarSomeSubType As Byte
    Public Property ccs_SubType As Byte
        Get
            Return mvarSomeSubType
        End Get
        Set(value As Byte)
            If mvarSomeSubType <> value Then
            End If
            mvarSomeSubType = value
        End Set
    End Property

    Private mvarSomeScale As Byte
    Public Property ccs_Scale As Byte
        Get
            Return mvarSomeScale
        End Get
        Set(value As Byte)
            If mvarSomeScale <> value Then
            End If
            mvarSomeScale = value
        End Set
    End Property

    Private mvarScaleSet As Boolean = False
    Public Property ScaleSet As Boolean
        Get
            Return mvarScaleSet
        End Get
        Set(value As Boolean)
            mvarScaleSet = value
        End Set
    End Property

    ''' <summary>
    ''' Event numbers supported for the current notification type; Nothing until first set.
    ''' </summary>
    Private mvarNET As List(Of Byte)

    Public Sensor_Multilevel_Types() As ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type
    Public Sensor_Alarm_Types() As ZW_ConstantsEnums.ZW_SENSOR_ALARM_TYPES
    Public Multi_Channel_Endpoint_Caps As List(Of Class_NoObfuscation.MCPacket)
    Public Multi_Instance_Info As Class_NoObfuscation.MIPacket

    ''' <summary>
    ''' Default indexed property, so obj(type) = bytes assigns here. Nothing clears the list, and an
    ''' empty array stores an empty list without checking the type. If a different non-zero type is
    ''' already stored, the assignment is ignored with no error. For example, with ccs_Type 0,
    ''' obj(T) = {1, 2} sets ccs_Type to T with list {1, 2}; a following obj(U) = {3}, where U
    ''' differs from T, changes nothing.
    ''' </summary>
    Default Public WriteOnly Property Set_Notification_Event_Types(Notification_Type As ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE) As Byte()
        Set(value As Byte())
            If value Is Nothing Then
                mvarNET = Nothing
                Exit Property
            End If
            If value.Length = 0 Then
                mvarNET = New List(Of Byte)
                Exit Property
            End If
            If mvarSomeType <> 0 Then
                If mvarSomeType <> Notification_Type Then
                    Exit Property
                End If
            End If
            mvarSomeType = Notification_Type
            mvarNET = New List(Of Byte)
            ' InsertRange copies the elements, so later edits to the caller's array don't reach
            ' the stored list.
            mvarNET.InsertRange(0, value)
        End Set
    End Property

    ''' <summary>
    ''' Returns the notification event type (number), evaluating it to the current notification type and whether it is
    ''' a valid entry for that notification type, index into get_Notification_Event to get the event text.
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property Notification_Event_Types As List(Of Byte)
        Get
            ' Returns Nothing unless the stored type is non-zero and a defined enum member.
            ' Otherwise it returns the live list, which may still be Nothing or empty, and changes
            ' made to it change the stored data.
            If Me.ccs_Type = 0 Then Return Nothing
            Dim tNType As ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE = Me.ccs_Type
            If Not [Enum].IsDefined(GetType(ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE), tNType) Then Return Nothing
            Return mvarNET
        End Get
    End Property

    ''' <summary>
    ''' Turns an event number into text by casting it to the event enum for the stored type, then
    ''' removing "_DATA" and turning underscores into spaces. A member named A_B_DATA yields "A B",
    ''' while a number with no member prints as its digits, for example "200".
    ''' </summary>
    Public ReadOnly Property Notification_Event(Event_Type As Byte) As String
        Get
            If mvarSomeType = 0 Then Return "Notification Type Invalid, Event=" & Event_Type.ToString
            Dim tNType As ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE = mvarSomeType
            If Not [Enum].IsDefined(GetType(ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE), tNType) Then Return "Notification Type Invalid, Event=" & Event_Type.ToString
            ' First and Reserved are answered here, before the Select, with fixed text that
            ' carries the event number.
            If tNType = ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.First Then Return "First Event=" & Event_Type.ToString 'first returns no data
            If tNType = ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Reserved Then Return "Notification Type Invalid, Event=" & Event_Type.ToString 'reserved returns no data
            Select Case tNType
                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Access_Control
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
                ' Reached for defined notification types that have no event enum mapped above.
                Case Else
                    Return "Unknown Notification Type, Event is " & Event_Type.ToString
            End Select
        End Get
    End Property

    ''' <summary>
    ''' True when the event's enum member name ends in "_DATA", compared in upper case. Numbers with
    ''' no member print as digits and so give False, as do an unset, undefined, First or Reserved
    ''' type.
    ''' </summary>
    Public ReadOnly Property Notification_Event_More_Data(Event_Type As Byte) As Boolean
        Get
            If mvarSomeType = 0 Then Return False
            Dim tNType As ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE = mvarSomeType
            If Not [Enum].IsDefined(GetType(ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE), tNType) Then Return False
            If tNType = ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.First Then Return False 'first returns no data
            If tNType = ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Reserved Then Return False 'reserved returns no data
            Select Case tNType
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
            End Select
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Backing store shared by Support_UShort and Support_Byte, so both views always show the same
    ''' data.
    ''' </summary>
    Private mvarSupport() As UInt16
    Public Property Support_UShort() As UInt16()
        Get
            Return mvarSupport
        End Get
        Set(ByVal Value As UInt16())
            mvarSupport = Value
        End Set
    End Property

    ''' <summary>
    ''' Narrows each value with CByte, so {&amp;H20, &amp;H25} gives bytes {&amp;H20, &amp;H25}. A
    ''' Nothing or empty store gives Nothing, and a value above 255 raises an OverflowException
    ''' during the conversion.
    ''' </summary>
    Public Property Support_Byte() As Byte()
        Get
            Dim tList() As Byte = Nothing
            If mvarSupport Is Nothing Then Return tList
            If mvarSupport.Length < 1 Then Return tList
            Dim tOut As New List(Of Byte)
            For i As Integer = 0 To mvarSupport.Length - 1
                tOut.Add(CByte(mvarSupport(i)))
            Next
            Return tOut.ToArray
        End Get
        Set(ByVal Value As Byte())
            ' A Nothing or empty array both store Nothing, so the getter never returns an empty
            ' array.
            If Value Is Nothing Then
                mvarSupport = Nothing
                Exit Property
            End If
            If Value.Length < 1 Then
                mvarSupport = Nothing
                Exit Property
            End If
            Dim tOut As New List(Of UInt16)
            ' Each byte is widened to UInt16 without any change in value.
            For i As Integer = 0 To Value.Length - 1
                tOut.Add(CType(Value(i), UInt16))
            Next
            mvarSupport = tOut.ToArray
        End Set
    End Property

    Friend Alarm_Types() As ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE = Nothing

    Friend WakeUp_Support As New ZW_ConstantsEnums.strWakeUp_Supported

    Private mvarWakeUp_CQ As New Queue
    ''' <summary>
    ''' A CHILD device uses its parent's ZWRoot queue, so all children share the parent's queue. The
    ''' getter returns Nothing when the device, its parent or the parent's ZWData is missing. A
    ''' non-child uses its own queue, which is created if needed.
    ''' </summary>
    Friend Property WakeUp_CQ() As Queue
        Get
            If CHILD Then
                Dim tdevice As clsZWaveDevice = Nothing
                tdevice = DM.Device_Get(dvRef)
                If tdevice Is Nothing Then Return Nothing
                Dim tdeviceP As clsZWaveDevice = Nothing
                tdeviceP = tdevice.GetParent
                If tdeviceP Is Nothing Then Return Nothing
                If tdeviceP.ZWData Is Nothing Then Return Nothing
                Return tdeviceP.ZWRoot.WakeUp_CQ
            End If
            If mvarWakeUp_CQ Is Nothing Then mvarWakeUp_CQ = New Queue
            Return mvarWakeUp_CQ
        End Get
        Set(ByVal Value As Queue)
            ' Mirrors the getter: a child writes the queue onto the parent's root and does
            ' nothing, without an error, if any link in that chain is missing.
            If CHILD Then
                Dim tdevice As clsZWaveDevice = Nothing
                tdevice = DM.Device_Get(dvRef)
                If tdevice Is Nothing Then Exit Property
                Dim tdeviceP As clsZWaveDevice = Nothing
                tdeviceP = tdevice.GetParent
                If tdeviceP Is Nothing Then Exit Property
                If tdeviceP.ZWData Is Nothing Then Exit Property
                tdeviceP.ZWRoot.WakeUp_CQ = Value
                Exit Property
            End If
            mvarWakeUp_CQ = Value
        End Set
    End Property

    ''' <summary>
    ''' Excluded from serialization, so after loading it is Nothing until MyNetwork fills it again.
    ''' </summary>
    <NonSerialized()> Private mvarZWNet As clsZWNetwork_V3dot0

    ''' <summary>
    ''' Reuses the cached network while its HomeID still matches; otherwise it fetches the network
    ''' again by the text home ID, and the result may be Nothing.
    ''' </summary>
    Private Function MyNetwork() As clsZWNetwork_V3dot0
        If mvarZWNet IsNot Nothing Then
            If mvarZWNet.HomeID = HomeID Then Return mvarZWNet
        End If
        mvarZWNet = DM.Network_Get_30(HomeID)
        Return mvarZWNet
    End Function

    ''' <summary>
    ''' True if Find appears in the root node's supported list or in its secure supported list. A
    ''' missing network or a node ID rejected by InvalidNode gives False.
    ''' </summary>
    Friend Function CheckClass(ByVal Find As Zensys.ZWave.CommandClasses.Types) As Boolean
        If MyNetwork() Is Nothing Then Return False
        Dim ID As Byte = RootNodeID
        If InvalidNode(ID) Then Return False
        If MyNetwork.Classes_Supported(ID) IsNot Nothing Then
            If MyNetwork.Classes_Supported(ID).Length > 0 Then
                If MyNetwork.Classes_Supported(ID).Contains(Find) Then Return True
            End If
        End If
        If MyNetwork.Classes_Supported_Secure(ID) IsNot Nothing Then
            If MyNetwork.Classes_Supported_Secure(ID).Length > 0 Then
                If MyNetwork.Classes_Supported_Secure(ID).Contains(Find) Then Return True
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Same two-list search as CheckClass, but over the classes the node controls rather than the
    ''' classes it supports.
    ''' </summary>
    Friend Function CheckClass_Controlled(ByVal Find As Zensys.ZWave.CommandClasses.Types) As Boolean
        If MyNetwork() Is Nothing Then Return False
        Dim ID As Byte = RootNodeID
        If InvalidNode(ID) Then Return False
        If MyNetwork.Classes_Controlled(ID) IsNot Nothing Then
            If MyNetwork.Classes_Controlled(ID).Length > 0 Then
                If MyNetwork.Classes_Controlled(ID).Contains(Find) Then Return True
            End If
        End If
        If MyNetwork.Classes_Controlled_Secure(ID) IsNot Nothing Then
            If MyNetwork.Classes_Controlled_Secure(ID).Length > 0 Then
                If MyNetwork.Classes_Controlled_Secure(ID).Contains(Find) Then Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Searches only the non-secure supported list, so a class offered only under security gives
    ''' False here.
    ''' </summary>
    Friend Function CheckClass_NonSecure(ByVal Find As Zensys.ZWave.CommandClasses.Types) As Boolean
        If MyNetwork() Is Nothing Then Return False
        Dim ID As Byte = RootNodeID
        If InvalidNode(ID) Then Return False
        If MyNetwork.Classes_Supported(ID) Is Nothing Then Return False
        If MyNetwork.Classes_Supported(ID).Length < 1 Then Return False
        Return MyNetwork.Classes_Supported(ID).Contains(Find)
    End Function

    ''' <summary>
    ''' Searches only the secure supported list; a missing or empty list gives False.
    ''' </summary>
    Friend Function CheckClass_Secure(ByVal Find As Zensys.ZWave.CommandClasses.Types) As Boolean
        If MyNetwork() Is Nothing Then Return False
        Dim ID As Byte = RootNodeID
        If InvalidNode(ID) Then Return False
        If MyNetwork.Classes_Supported_Secure(ID) Is Nothing Then Return False
        If MyNetwork.Classes_Supported_Secure(ID).Length < 1 Then Return False
        Return MyNetwork.Classes_Supported_Secure(ID).Contains(Find)
    End Function

    ''' <summary>
    ''' Passes through the network's per-node flag for the root node, or False when the network or
    ''' node ID is unusable.
    ''' </summary>
    Public ReadOnly Property Classes_Present As Boolean
        Get
            If MyNetwork() Is Nothing Then Return False
            Dim ID As Byte = RootNodeID
            If InvalidNode(ID) Then Return False
            Return MyNetwork.Classes_Present(ID)
        End Get
    End Property

    Public ReadOnly Property Secure_Classes_Present As Boolean
        Get
            If MyNetwork() Is Nothing Then Return False
            Dim ID As Byte = RootNodeID
            If InvalidNode(ID) Then Return False
            Return MyNetwork.Secure_Classes_Present(ID)
        End Get
    End Property

    ''' <summary>
    ''' True only when at least one group has been reported and every group in AssGroupList has
    ''' details with a MaxThisGroup of at least 1. A missing group or a lookup exception gives
    ''' False. For example, groups 1 and 2 with limits 5 and 0 give False.
    ''' </summary>
    Friend ReadOnly Property Got_Assoc_Group_Limits As Boolean
        Get
            Dim tass As Class_NoObfuscation.clsAssInformationV2.clsAssDetailMulti = Nothing
            If Associations.Num_Ass_Groups_Reported < 1 Then Return False
            For Each tGroup As Byte In Associations.AssGroupList
                Try
                    tass = Associations(tGroup)
                Catch ex As Exception
                    tass = Nothing
                End Try
                If tass Is Nothing Then Return False
                If tass.MaxThisGroup < 1 Then Return False
            Next
            Return True
        End Get
    End Property
    Private mvarAssociations As Class_NoObfuscation.clsAssInformationV2
    ''' <summary>
    ''' Never returns Nothing: an empty clsAssInformationV2 is created on first read when none is
    ''' stored.
    ''' </summary>
    Friend Property Associations As Class_NoObfuscation.clsAssInformationV2
        Get
            If mvarAssociations Is Nothing Then mvarAssociations = New Class_NoObfuscation.clsAssInformationV2
            Return mvarAssociations
        End Get
        Set(value As Class_NoObfuscation.clsAssInformationV2)
            mvarAssociations = value
        End Set
    End Property

    Friend ScaleText As String = ""

    Friend AdditionalDisplayData() As String

    ''' <summary>
    ''' Clears the cached node ID to 0; RootNodeID overwrites it again whenever dvRef is positive
    ''' and the device lookup succeeds.
    ''' </summary>
    Friend Sub SetNonNode()
        mvarNodeID = 0
    End Sub

    ''' <summary>
    ''' Re-points this data at another root's home ID and node ID; with Nothing it returns False and
    ''' leaves the state unchanged.
    ''' </summary>
    Friend Function SetToNode(ByRef Root As clsZWaveRoot) As Boolean
        If Root Is Nothing Then Return False
        mvarHomeIDRaw = Root.HomeIDRaw
        mvarNodeID = Root.NodeID
        Return True
    End Function

    Public Set_Remote_Interface As Boolean = False
    Public IgnorantNonListener As Boolean
    Public LevelChangeStart As DateTime
    Public LevelChangeDecrease As Boolean
    Public LevelChangeStartLevel As Integer
    Public LevelChangeIgnoreStart As Boolean = True
    Public LevelChangeStartLevelOption50 As Boolean = True
    Public DimmingDuration As Byte = &HFF
    Public SimpleAVSeqNumber As Byte = 1
    Public SecuritySchemeDone As Boolean = False

    ''' <summary>
    ''' Rejects a missing root or a reference below 1 with an exception, so every constructed object
    ''' has a positive dvRef and a home ID seeded from its root.
    ''' </summary>
    Public Sub New(ByRef Root As clsZWaveRoot, ByVal dvRefIN As Integer)
        If Root Is Nothing Then Throw New Exception("Initializing ZWData requires a reference to the Root Node object.")
        If dvRefIN < 1 Then Throw New Exception("Initializing ZWData requires a HomeSeer device reference ID.")
        dvRef = dvRefIN
        mvarHomeIDRaw = Root.HomeIDRaw
        mvarNodeID = Root.NodeID
        ' Always true after the guard above, so the relationship always starts at Not_Set instead
        ' of -1.
        If dvRef > 0 Then mvarRelationship = Enums.eRelationship.Not_Set
        ' Created up front so associations data exists from construction, even before the lazy
        ' getter runs.
        mvarAssociations = New Class_NoObfuscation.clsAssInformationV2
    End Sub

End Class

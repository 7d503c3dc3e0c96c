' Holds the Z-Wave data attached to one HomeSeer device reference: home ID and node ID, command
' class and version, manufacturer identifiers, polling settings, associations, a scene, and
' notification type and event lists. Several members fill themselves in when read: the device
' relationship is fetched once and cached, the node ID is refreshed from the device record on each
' read, and the scene is found in, or created in, the network that matches HomeIDRaw. The
' command-class checks resolve a cached network by the home ID string and query it with the root
' node ID. The constructor needs a root node and a positive device reference, and the lookups
' depend on both.
#Region "Imports"
Imports HomeSeerAPI
Imports Scheduler

Imports Zensys.ZWave
Imports Zensys.ZWave.CommandClasses
Imports Zensys.ZWave.Enums
Imports Zensys.ZWave.Xml
Imports System.Xml.Serialization
Imports HSZWLib.ZWXmlFunctions
#End Region

''' <summary>
''' Serializable; the cached network object is the only field marked NonSerialized, so it is looked
''' up again after deserialization.
''' </summary>
<Serializable()> _
Friend Class clsZWaveData

	''' <summary>
	''' HomeSeer device reference. When it is below 1, Scene returns Nothing and RootNodeID returns
	''' its cached value without a refresh.
	''' </summary>
	Public dvRef As Integer
	Friend Dirty As Boolean = False
	Public ReadOnly Property Version() As Double
		Get
			Return 2.1
		End Get
	End Property
#Region "HomeID and NodeID - Somewhat Public"
	'========================================================================================
	'HomeID and NodeID - Somewhat Public
	'========================================================================================
	Private mvarRelationship As HomeSeerAPI.Enums.eRelationship = -1
	''' <summary>
	''' -1 means the relationship has not been fetched yet. The first read asks the device for its
	''' relationship and caches it. If the lookup fails, the value stays -1 and the next read tries
	''' again. Both Parent_Root and Standalone count as a parent.
	''' </summary>
	Public ReadOnly Property PARENT() As Boolean
		Get
			If mvarRelationship = -1 Then
				If hs Is Nothing = False Then
					Dim dv As Scheduler.Classes.DeviceClass = Nothing
					Try
						dv = hs.GetDeviceByRef(dvRef)
					Catch ex As Exception
						dv = Nothing
					End Try
					If dv Is Nothing = False Then _
						 mvarRelationship = dv.Relationship(hs)
				End If
			End If
			If mvarRelationship = HomeSeerAPI.Enums.eRelationship.Parent_Root Then _
				 Return True
			If mvarRelationship = HomeSeerAPI.Enums.eRelationship.Standalone Then _
				 Return True
			Return False
		End Get
	End Property
	''' <summary>
	''' Uses the same lazy lookup as PARENT, but tests hs before the cache. Only Child returns True,
	''' so a relationship still at -1 makes both PARENT and CHILD return False.
	''' </summary>
	Public ReadOnly Property CHILD() As Boolean
		Get
			If hs Is Nothing = False Then
				If mvarRelationship = -1 Then
					Dim dv As Scheduler.Classes.DeviceClass = Nothing
					Try
						dv = hs.GetDeviceByRef(dvRef)
					Catch ex As Exception
						dv = Nothing
					End Try
					If dv Is Nothing = False Then _
						 mvarRelationship = dv.Relationship(hs)
				End If
			End If
			If mvarRelationship = HomeSeerAPI.Enums.eRelationship.Child Then Return True Else Return False
		End Get
	End Property
	''' <summary>
	''' Returns the cached value as it stands, with no lookup, so it can still be -1.
	''' </summary>
	Friend ReadOnly Property mvRelate() As HomeSeerAPI.Enums.eRelationship
		Get
			mvRelate = mvarRelationship
		End Get
	End Property
	''' <summary>
	''' The cache is updated first. The value is then written to the HomeSeer device only when hs
	''' exists; otherwise only the local copy changes.
	''' </summary>
	Public WriteOnly Property Relationship() As HomeSeerAPI.Enums.eRelationship
		Set(ByVal value As HomeSeerAPI.Enums.eRelationship)
			mvarRelationship = value
			If hs Is Nothing = True Then Exit Property
			hs.DeviceProperty_Int(dvRef, HomeSeerAPI.Enums.eDeviceProperty.Relationship, CInt(mvarRelationship))
			Exit Property
		End Set
	End Property

	''' <summary>
	''' Treats a missing array, or one whose first four bytes are all zero, as having no home ID. An
	''' array shorter than four bytes would throw here.
	''' </summary>
	Private Function ValidHomeID() As Boolean
		If mvarHomeIDRaw Is Nothing = True Then Return False
		If mvarHomeIDRaw(0) = 0 And mvarHomeIDRaw(1) = 0 And _
			 mvarHomeIDRaw(2) = 0 And mvarHomeIDRaw(3) = 0 Then Return False
		Return True
	End Function

	Dim mvarNodeID As Byte
	''' <summary>
	''' Each read with dvRef above 0 replaces mvarNodeID with Node_ID from the device object stored
	''' for dvRef. Any failure leaves the cached value, which is set by the constructor, SetToNode
	''' or SetNonNode. A zero written by SetNonNode is overwritten on the next read whenever that
	''' device object exists.
	''' </summary>
	Friend ReadOnly Property RootNodeID() As Byte
		Get
			'do not trust value just initialized to 0, reach into HS device values and check if got correct nodeid
			If dvRef > 0 Then
				Try
					Dim R As clsZWaveDevice = Nothing
					Try
						R = DM.Device_Get(dvRef)
					Catch ex As Exception
						R = Nothing
					End Try
					If R Is Nothing = False Then
						mvarNodeID = R.Node_ID
					End If
				Catch
				End Try
			End If
			Return mvarNodeID
		End Get
	End Property
	''' <summary>
	''' Four-byte home ID. The constructor and SetToNode assign Root.HomeIDRaw by reference, and
	''' HomeIDRaw hands out this same array, so a caller writing into it changes this object's home
	''' ID.
	''' </summary>
	Private mvarHomeIDRaw(3) As Byte
	Friend ReadOnly Property HomeIDRaw() As Byte()
		Get
			Return mvarHomeIDRaw
		End Get
	End Property
	''' <summary>
	''' String form of the raw home ID. It is the key for Network_Get_30 in MyNetwork and Node_Type,
	''' and the value compared against NewScene.HomeID in the Scene setter.
	''' </summary>
	Friend ReadOnly Property HomeID() As String
		Get
			Return Util.HomeIDRawToString(mvarHomeIDRaw)
		End Get
	End Property
#End Region

#Region "ZW Data Values - Somewhat Public"
	'========================================================================================
	'ZW Data Values - Somewhat Public
	'========================================================================================

	Public CCBasic As Boolean = False
	Private mvarCommandClass As Integer
	''' <summary>
	''' Stored as an Integer but returned through CByte, so a stored value above 255 throws
	''' OverflowException on read. Assigning a different class resets CommandClass_Version to 0, so
	''' a version learned for the old class is not kept.
	''' </summary>
	Public Property CommandClass() As Zensys.ZWave.CommandClasses.Types
		Get
			Return CByte(mvarCommandClass)
		End Get
		Set(ByVal value As Zensys.ZWave.CommandClasses.Types)
			If CInt(value) <> mvarCommandClass Then CommandClass_Version = 0

			mvarCommandClass = CInt(value)
		End Set
	End Property

	Public GotCCVersion As Boolean = False
	Private mvarCommandClass_Version As Byte
	''' <summary>
	''' Reset to 0 by the CommandClass setter whenever the class changes. Assigning it has no other
	''' effect.
	''' </summary>
	Public Property CommandClass_Version() As Byte
		Get
			Return mvarCommandClass_Version
		End Get
		Set(ByVal value As Byte)
			If value <> mvarCommandClass_Version Then

			End If
			mvarCommandClass_Version = value
		End Set
	End Property

	Private mvarCommandClass_Instance As Integer
	Public Property CommandClass_Instance() As Integer
		Get
			Return mvarCommandClass_Instance
		End Get
		Set(ByVal value As Integer)
			If mvarCommandClass_Instance <> value Then

			End If
			mvarCommandClass_Instance = value
		End Set
	End Property

	Private mvarNeighborInfo() As Byte
	''' <summary>
	''' The array is stored and returned by reference, not copied.
	''' </summary>
	Public Property Neighbor_Info() As Byte()
		Get
			Return mvarNeighborInfo
		End Get
		Set(ByVal value As Byte())
			mvarNeighborInfo = value
		End Set
	End Property

	Private mvarMeterSupport As clsMETER_SUPPORTED = Nothing
	Public Property Meter_Support_Obj() As clsMETER_SUPPORTED
		Get
			Return mvarMeterSupport
		End Get
		Set(ByVal value As clsMETER_SUPPORTED)
			mvarMeterSupport = value
		End Set
	End Property

	'power
	Public Meter_Energy_Rate As Single

	Private mvarMFGID As Integer
	Public Property Manufacturer_ID() As Integer
		Get
			Return mvarMFGID
		End Get
		Set(ByVal value As Integer)
			mvarMFGID = value
		End Set
	End Property

	Private mvarProdID As UShort
	Public Property Manufacturer_Prod_ID() As UShort
		Get
			Return mvarProdID
		End Get
		Set(ByVal value As UShort)
			mvarProdID = value
		End Set
	End Property

	Private mvarProdType As UShort
	Public Property Manufacturer_Prod_Type() As UShort
		Get
			Return mvarProdType
		End Get
		Set(ByVal value As UShort)
			mvarProdType = value
		End Set
	End Property

	Private mvarZWave_Node_Version As String = ""
	''' <summary>
	''' Never returns Nothing: a Nothing value, whether assigned or already stored, becomes "".
	''' </summary>
	Public Property Node_Version() As String
		Get
			If mvarZWave_Node_Version Is Nothing Then mvarZWave_Node_Version = ""
			Return mvarZWave_Node_Version
		End Get
		Set(ByVal value As String)
			If value Is Nothing Then mvarZWave_Node_Version = "" : Exit Property

			mvarZWave_Node_Version = value

		End Set
	End Property

	Friend Node_Name_Retrieved As String = ""
	Friend Node_Location_Retrieved As String = ""

	''' <summary>
	''' Looks up the device object on every read and returns 0 if there is none. A valid node ID
	''' from that object refreshes mvarNodeID. GenericType is then read from that node's root entry
	''' in the network for HomeID, and the result is 0 when the network or the root entry is
	''' missing. Unlike RootNodeID, there is no Try here, so an exception from Device_Get propagates
	''' to the caller.
	''' </summary>
	Public ReadOnly Property Node_Type() As Zensys.ZWave.GenericDevices.Types
		Get
			Dim zr As clsZWaveDevice = Nothing
			zr = DM.Device_Get(dvRef)
			If zr Is Nothing Then Return 0
			If ValidNode(zr.Node_ID) = True Then mvarNodeID = zr.Node_ID

			Dim n As clsZWNetwork_V3dot0 = Nothing
			n = DM.Network_Get_30(HomeID)
			If n Is Nothing = False Then
				If n.ZWRoot(mvarNodeID) Is Nothing = False Then
					Return n.ZWRoot(mvarNodeID).GenericType
				Else
					Return 0
				End If
			Else
				Return 0
			End If

		End Get
	End Property

	Private mvarPollrate As Integer
	''' <summary>
	''' Negative rates are clamped, so setting -5 stores 0.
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

	Public PollCounter As Integer
	Public Poll_Failures As Integer
	Private mvarPollChanges As List(Of Class_NoObfuscation.PollChange)
	''' <summary>
	''' Never returns Nothing: both the getter and the setter replace Nothing with an empty list.
	''' </summary>
	Public Property PollChanges() As List(Of Class_NoObfuscation.PollChange)
		Get
			If mvarPollChanges Is Nothing = True Then mvarPollChanges = New List(Of Class_NoObfuscation.PollChange)
			Return mvarPollChanges
		End Get
		Set(ByVal value As List(Of Class_NoObfuscation.PollChange))
			mvarPollChanges = value
			If mvarPollChanges Is Nothing = True Then mvarPollChanges = New List(Of Class_NoObfuscation.PollChange)
		End Set
	End Property

	Friend User_Codes_Count As Integer
	Friend Door_Lock_Logging_Max_Records As Short

#End Region

#Region "Scenes and Associations"
	'========================================================================================
	'Scenes and Associations
	'========================================================================================
	'==========================================
	'V3.0 Networks
	Public Scene_Button As Byte
	Private mvarScene As clsZWScene
	Private mvarSceneName As String = ""
	''' <summary>
	''' Pins the scene name to ManualScene_ followed by dvRef; for example, dvRef 42 gives
	''' "ManualScene_42". It does not touch mvarScene directly. The Scene getter notices the name
	''' mismatch and resolves the scene again.
	''' </summary>
	Friend Sub Scene_KeepManual()
		If SceneName = "ManualScene_" & dvRef.ToString() Then Exit Sub
		SceneName = "ManualScene_" & dvRef.ToString()
	End Sub
	''' <summary>
	''' The setter trims the name. Nothing or a whitespace-only name clears both the name and the
	''' cached scene. A real name keeps the cached scene object, which the Scene getter then
	''' discards if its name no longer matches.
	''' </summary>
	Friend Property SceneName() As String
		Get
			If mvarSceneName Is Nothing Then mvarSceneName = ""
			Return mvarSceneName
		End Get
		Set(ByVal NewScene As String)
			If NewScene Is Nothing = True Then
				mvarSceneName = ""
				mvarScene = Nothing
			Else
				If String.IsNullOrEmpty(NewScene.Trim) = True Then
					mvarSceneName = ""
					mvarScene = Nothing
				Else
					mvarSceneName = NewScene.Trim
				End If
			End If
		End Set
	End Property
	''' <summary>
	''' The getter runs at most two passes. If a scene is cached and its name matches SceneName, it
	''' is returned. If the names differ, the cache is dropped and the loop repeats. With no cached
	''' scene, every branch returns in that same pass.
	''' </summary>
	Public Property Scene() As clsZWScene
		'Can be set by networks considering it as orphaned
		Get
			If dvRef < 1 Then Return Nothing
			Do
				If mvarScene Is Nothing = True Then
					'need new instance
					Dim n As clsZWNetwork_V3dot0 = Nothing
					Try
						n = GetNet()
					Catch
						n = Nothing
					End Try
					If n Is Nothing Then Return Nothing
					If n.gZWave Is Nothing Then Return Nothing
					' A blank name falls back to this device's manual scene name, so a device
					' always has some scene to look up.
					If String.IsNullOrEmpty(SceneName.Trim) = True Then _
						 SceneName = "ManualScene_" & dvRef.ToString()

					Try
						mvarScene = n.Scene_Get(SceneName)
					Catch ex As Exception
						mvarScene = Nothing
					End Try
					If mvarScene Is Nothing = False Then
						Return mvarScene
					End If

					'ok, maybe need to have default ZWData
					If SceneName.StartsWith("ManualScene_") = True Then
						' The new scene is returned even when Scene_Add fails. It is saved to the
						' database only when the network accepts it.
						mvarScene = New clsZWScene(HomeIDRaw)
						mvarScene.SceneName = SceneName

						'add the fresh instance to network which will "own" it/keep it valid
						If n.Scene_Add(mvarScene) = True Then
							DoDBConfigItem(Util.DBDoWhat.SaveZWScene, mvarScene, 0)
						End If

						Return mvarScene
					End If

					'otherwise no idea what to do:
					Return Nothing
				End If
				'got instance, see if got correct sceneName
				If mvarScene.SceneName = SceneName Then
					'right scene, we are done
					Return mvarScene
				End If
				'almost got to have bug to get here.  maybe reset mvarScene and try again
				mvarScene = Nothing
			Loop
		End Get
		Set(ByVal NewScene As clsZWScene)
			'To set Scene property, its SceneName property gets changed, then get/set again to connect with appropriate
			'network's scene object
			If NewScene Is Nothing = True And dvRef > 0 Then
				mvarScene = Nothing
				SceneName = ""
				Exit Property
			End If
			' A scene from another network is rejected with an exception before any state changes.
			If NewScene.HomeID <> HomeID Then _
				 Throw New Exception("Scene property of ZWData was attempted to be set to a scene with a different HomeID than ZWData's HomeID.  You can't do that.")

			' Only the name is taken from NewScene. The stored object is then looked up again from
			' the network, so mvarScene holds the network's own instance rather than the caller's.
			' If the network or the scene cannot be found, the name is kept and the getter retries
			' later.
			SceneName = NewScene.SceneName
			mvarScene = Nothing

			Dim n As clsZWNetwork_V3dot0 = Nothing
			Try
				n = GetNet()
			Catch
				n = Nothing
			End Try
			If n Is Nothing Then Exit Property

			mvarScene = n.Scene_Get(SceneName)
			If mvarScene Is Nothing Then Exit Property

			' A manual scene named for another device is moved to this device. It is removed from
			' the network and the database under its old name, renamed ManualScene_ followed by
			' dvRef, then added and saved again. For example, with dvRef 42, "ManualScene_17"
			' becomes "ManualScene_42".
			If mvarScene.IsManual = True Then
				'we want a manual scene
				If mvarScene.SceneName = "ManualScene_" & dvRef.ToString() Then

				Else
					'got a weird manual scene, go back to correct manual scene scene name
					Try
						If n.Scene_Exists(mvarScene.SceneName) Then _
													n.Scene_Remove(mvarScene.SceneName)
						DoDBConfigItem(Util.DBDoWhat.DeleteZWScene, mvarScene, 0)
					Catch
					End Try
					mvarScene.SceneName = "ManualScene_" & dvRef.ToString()
					SceneName = mvarScene.SceneName


					Try
						If n.Scene_Add(mvarScene) = True Then
							DoDBConfigItem(Util.DBDoWhat.SaveZWScene, mvarScene, 0)
						End If
					Catch
					End Try
				End If
			End If
			' Every scene that reaches this point is removed from the network, added again under
			' its current name and saved. For a manual scene that was just renamed, this repeats
			' the add and save done above. Errors are ignored.
			Try
				If n.Scene_Exists(mvarScene.SceneName) Then _
										n.Scene_Remove(mvarScene.SceneName)
				n.Scene_Add(mvarScene)
				DoDBConfigItem(Util.DBDoWhat.SaveZWScene, mvarScene, 0)
			Catch
			End Try
		End Set
	End Property

	''' <summary>
	''' Resolves the network by the raw home ID on every call and turns exceptions into Nothing.
	''' Unlike MyNetwork, it does not cache the result.
	''' </summary>
	Private Function GetNet() As clsZWNetwork_V3dot0
		Dim tNet As clsZWNetwork_V3dot0 = Nothing
		Try
			tNet = DM.Network_Get(HomeIDRaw)
		Catch
			tNet = Nothing
		End Try
		Return tNet
	End Function

	Public Climate_Control_Setback As Byte

#End Region

	Friend WakeUp_Support As ZW_ConstantsEnums.strWakeUp_Supported
	''' <summary>
	''' A non-generic queue, created with the object.
	''' </summary>
	Friend WakeUp_Queue As Queue = New Queue


#Region "Device Data Retrieved During Optimizations"
	'these values come directly from specific calls and don't really fit anywhere else

	Private mvarSupport() As UShort
	Public Property Support_UShort() As UShort()
		Get
			Return mvarSupport
		End Get
		Set(ByVal value As UShort())
			mvarSupport = value
		End Set
	End Property
	''' <summary>
	''' The getter narrows each UShort with CByte, so a stored value above 255 throws
	''' OverflowException. A missing or empty array is returned as Nothing. The setter widens each
	''' byte, for example {&amp;H20, &amp;H25} becomes UShort {32, 37}, and an empty input is stored
	''' as Nothing.
	''' </summary>
	Public Property Support_Byte() As Byte()
		Get
			Dim bs() As Byte = Nothing
			If mvarSupport Is Nothing Then Return bs
			If mvarSupport.Length < 1 Then Return bs
			Dim wls As New List(Of Byte)
			For inputpos As Integer = 0 To mvarSupport.Length - 1
				wls.Add(CByte(mvarSupport(inputpos)))
			Next
			Return wls.ToArray
		End Get
		Set(ByVal Value As Byte())
			If Value Is Nothing Then mvarSupport = Nothing : Exit Property
			If Value.Length < 1 Then mvarSupport = Nothing : Exit Property

			Dim wls As New List(Of UShort)
			For inputpos As Integer = 0 To Value.Length - 1
				wls.Add(Value(inputpos))
			Next
			mvarSupport = wls.ToArray
		End Set
	End Property

	Friend Alarm_Types() As ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE


#End Region

#Region "used to copy data between Z-Wave files so more complete approach is used"
	''' <summary>
	''' Excluded from serialization, so the network is resolved again after the object is loaded.
	''' </summary>
	<NonSerialized()> _
	Private mvarZWNet As clsZWNetwork_V3dot0 = Nothing
	''' <summary>
	''' Reuses the cached network only while its HomeID matches this object's HomeID. A change of
	''' home ID forces a fresh lookup. A Nothing result is cached too, but it fails the first check,
	''' so the next call looks the network up again.
	''' </summary>
	Private Function MyNetwork() As clsZWNetwork_V3dot0
		If Not mvarZWNet Is Nothing Then
			If mvarZWNet.HomeID = HomeID Then _
				Return mvarZWNet
		End If

		mvarZWNet = DM.Network_Get_30(HomeID)

		Return mvarZWNet
	End Function
	''' <summary>
	''' True if the class appears in either the non-secure or the secure supported list of the root
	''' node. RootNodeID is read once because every read repeats the device lookup. Each MyNetwork
	''' call returns the cached network unless the home ID has changed.
	''' </summary>
	Friend Function CheckClass(ByVal Find As Zensys.ZWave.CommandClasses.Types) As Boolean
		If MyNetwork() Is Nothing Then Return False
		Dim rootID As Byte = RootNodeID
		If InvalidNode(rootID) Then Return False
		If MyNetwork.Classes_Supported(rootID) Is Nothing = False AndAlso MyNetwork.Classes_Supported(rootID).Length > 0 Then _
					   If MyNetwork.Classes_Supported(rootID).Contains(Find) = True Then Return True
		If MyNetwork.Classes_Supported_Secure(rootID) Is Nothing = False AndAlso MyNetwork.Classes_Supported_Secure(rootID).Length > 0 Then _
					   If MyNetwork.Classes_Supported_Secure(rootID).Contains(Find) = True Then Return True
		Return False
	End Function
	''' <summary>
	''' Same pattern as CheckClass, but searches the non-secure and secure controlled lists.
	''' </summary>
	Friend Function CheckClass_Controlled(ByVal Find As Zensys.ZWave.CommandClasses.Types) As Boolean
		If MyNetwork() Is Nothing Then Return False
		Dim rootID As Byte = RootNodeID
		If InvalidNode(rootID) Then Return False
		If MyNetwork.Classes_Controlled(rootID) Is Nothing = False AndAlso MyNetwork.Classes_Controlled(rootID).Length > 0 Then _
					   If MyNetwork.Classes_Controlled(rootID).Contains(Find) = True Then Return True
		If MyNetwork.Classes_Controlled_Secure(rootID) Is Nothing = False AndAlso MyNetwork.Classes_Controlled_Secure(rootID).Length > 0 Then _
					   If MyNetwork.Classes_Controlled_Secure(rootID).Contains(Find) = True Then Return True
		Return False
	End Function
	''' <summary>
	''' Searches only the non-secure supported list, so a class offered only securely gives False.
	''' </summary>
	Friend Function CheckClass_NonSecure(ByVal Find As Zensys.ZWave.CommandClasses.Types) As Boolean
		If MyNetwork() Is Nothing Then Return False
		Dim rootID As Byte = RootNodeID
		If InvalidNode(rootID) Then Return False
		If MyNetwork.Classes_Supported(rootID) Is Nothing = False AndAlso MyNetwork.Classes_Supported(rootID).Length > 0 Then _
					   If MyNetwork.Classes_Supported(rootID).Contains(Find) = True Then Return True
		Return False
	End Function
	''' <summary>
	''' Searches only the secure supported list.
	''' </summary>
	Friend Function CheckClass_Secure(ByVal Find As Zensys.ZWave.CommandClasses.Types) As Boolean
		If MyNetwork() Is Nothing Then Return False
		Dim rootID As Byte = RootNodeID
		If InvalidNode(rootID) Then Return False
		If MyNetwork.Classes_Supported_Secure(rootID) Is Nothing = False AndAlso MyNetwork.Classes_Supported_Secure(rootID).Length > 0 Then _
					   If MyNetwork.Classes_Supported_Secure(rootID).Contains(Find) = True Then Return True
		Return False

	End Function

	''' <summary>
	''' Returns False when the network or the root node ID is unusable; otherwise the result comes
	''' from the network's flag for that node.
	''' </summary>
	Public ReadOnly Property Classes_Present() As Boolean
		Get
			If MyNetwork() Is Nothing Then Return False
			Dim rootID As Byte = RootNodeID
			If InvalidNode(rootID) Then Return False
			Return MyNetwork.Classes_Present(rootID)

		End Get
	End Property


	Public ReadOnly Property Secure_Classes_Present() As Boolean
		Get
			If MyNetwork() Is Nothing Then Return False
			Dim rootID As Byte = RootNodeID
			If InvalidNode(rootID) Then Return False
			Return MyNetwork.Secure_Classes_Present(rootID)
		End Get
	End Property

	''' <summary>
	''' Returns False until at least one group has been reported. It returns True as soon as any
	''' listed group has a positive MaxThisGroup, and expects Associations(g) to return an entry for
	''' every group in AssGroupList.
	''' </summary>
	Friend ReadOnly Property Got_Assoc_Group_Limits() As Boolean
		Get
			Dim gd As Class_NoObfuscation.clsAssInformation.clsAssDetail = Nothing
			If Associations.Num_Ass_Groups_Reported < 1 Then _
				 Return False

			For Each g As Byte In Associations.AssGroupList()
				gd = Associations(g)
				If gd.MaxThisGroup > 0 Then Return True
			Next
			Return False
		End Get
	End Property

#End Region

#Region "Fancy Scene Stuff"
	''' <summary>
	''' Clears only the cached node ID. RootNodeID restores it from the device record on its next
	''' read whenever dvRef is positive.
	''' </summary>
	Friend Sub SetNonNode()
		mvarNodeID = 0
	End Sub
	''' <summary>
	''' Takes the root's home ID array by reference and its node ID. dvRef, the relationship and the
	''' scene are left unchanged. A Nothing root returns False and changes nothing.
	''' </summary>
	Friend Function SetToNode(ByRef Root As clsZWaveRoot) As Boolean
		If Root Is Nothing Then Return False
		mvarHomeIDRaw = Root.HomeIDRaw
		mvarNodeID = Root.NodeID
		Return True
	End Function
	''' <summary>
	''' Rejects a missing root or a device reference below 1. The relationship cache is set to 0
	''' rather than -1, so PARENT and CHILD skip their device lookup and compare 0 against the enum
	''' until Relationship is assigned.
	''' </summary>
	Public Sub New(ByRef Root As clsZWaveRoot, ByVal dvRefIN As Integer)
		If Root Is Nothing Then Throw New Exception("Initializing ZWData requires a reference to the Root Node object.")
		If dvRefIN < 1 Then Throw New Exception("Initializing ZWData requires a HomeSeer device reference ID.")

		'Copy stuff
		dvRef = dvRefIN
		mvarHomeIDRaw = Root.HomeIDRaw
		mvarNodeID = Root.NodeID
		If dvRef > 0 Then mvarRelationship = 0

		mvarAssociations = New Class_NoObfuscation.clsAssInformation

	End Sub
	Private mvarAssociations As Class_NoObfuscation.clsAssInformation
	''' <summary>
	''' Never returns Nothing: a missing instance, for example after deserialization, is created on
	''' first read.
	''' </summary>
	Friend Property Associations() As Class_NoObfuscation.clsAssInformation
		Get
			If mvarAssociations Is Nothing Then mvarAssociations = New Class_NoObfuscation.clsAssInformation
			Return mvarAssociations
		End Get
		Set(ByVal Value As Class_NoObfuscation.clsAssInformation)
			mvarAssociations = Value
		End Set
	End Property
#End Region

#Region "Device Setpoint"

	Friend ScaleText As String = "" 'text version of scale for display
	Friend AdditionalDisplayData() As String

#End Region

	Private mvarSomeType As Byte
	''' <summary>
	''' The notification members share this value. Set_Notification_Event_Types writes it as the
	''' notification type, and Notification_Event_Types, Notification_Event and
	''' Notification_Event_More_Data read it.
	''' </summary>
	Public Property ccs_Type() As Byte
		Get
			Return mvarSomeType
		End Get
		Set(ByVal value As Byte)
			If mvarSomeType <> value Then

			End If
			mvarSomeType = value
		End Set
	End Property

	Private mvarSomeSubType As Byte
	Public Property ccs_SubType() As Byte
		Get
			Return mvarSomeSubType
		End Get
		Set(ByVal value As Byte)
			If mvarSomeSubType <> value Then

			End If
			mvarSomeSubType = value
		End Set
	End Property


	Private mvarSomeScale As Byte
	Public Property ccs_Scale() As Byte
		Get
			Return mvarSomeScale
		End Get
		Set(ByVal value As Byte)
			If mvarSomeScale <> value Then

			End If
			mvarSomeScale = value
		End Set
	End Property

	Private mvarScaleSet As Boolean = False
	Public Property ScaleSet() As Boolean
		Get
			Return mvarScaleSet
		End Get
		Set(ByVal value As Boolean)
			mvarScaleSet = value
		End Set
	End Property


	Private mvarNET As List(Of Byte)
	''' <summary>
	''' Nothing clears the list, and an empty array stores an empty list without touching the type.
	''' If a different type is already set, the call is ignored. Otherwise the type is recorded and
	''' the bytes are copied into a new list. For example, with the type at 0, setting Smoke with
	''' {1, 2} stores Smoke and {1, 2}; a later call for Water is then ignored.
	''' </summary>
	Public WriteOnly Property Set_Notification_Event_Types(ByVal Notification_Type As ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE) As Byte()
		Set(ByVal value As Byte())
			If value Is Nothing Then mvarNET = Nothing : Exit Property
			If value.Length = 0 Then mvarNET = New List(Of Byte) : Exit Property
			If Not mvarSomeType = 0 Then If Not mvarSomeType = CByte(Notification_Type) Then Exit Property
			mvarSomeType = Notification_Type
			mvarNET = New List(Of Byte)
			mvarNET.InsertRange(0, value)
		End Set
	End Property

	''' <summary>
	''' Returns Nothing when no type is set or the stored byte is not a defined notification type.
	''' Otherwise it returns the list itself, which can still be Nothing.
	''' </summary>
	Public ReadOnly Property Notification_Event_Types() As List(Of Byte)
		Get
			If ccs_Type = 0 Then Return Nothing
			Dim EType As ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE = ccs_Type
			If Not System.Enum.IsDefined(GetType(ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE), EType) = True Then Return Nothing

			Return mvarNET
		End Get
	End Property

	''' <summary>
	''' Turns an event byte into text by casting it to the event enum for the current type. The
	''' getter removes "_DATA" and turns underscores into spaces, so a member named X_Y_DATA would
	''' read "X Y". An event byte with no enum member comes out as its digits, because enum ToString
	''' returns the number.
	''' </summary>
	Public ReadOnly Property Notification_Event(ByVal Event_Type As Byte) As String
		Get
			If mvarSomeType = 0 Then Return "Notification Type Invalid, Event=" & Event_Type.ToString
			Dim nt As ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE = mvarSomeType
			If Not System.Enum.IsDefined(GetType(ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE), nt) = True Then Return "Notification Type Invalid, Event=" & Event_Type.ToString

			Select Case nt
				Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.First : Return "First Event=" & Event_Type.ToString
				Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Reserved : Return "Notification Type Invalid, Event=" & Event_Type.ToString
				Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Access_Control : Return CType(Event_Type, ZW_ConstantsEnums.NOTIFICATION_EVENT_ACCESS_CONTROL).ToString.Replace("_DATA", "").Replace("_", " ")
				Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Home_Security : Return (CType(Event_Type, ZW_ConstantsEnums.NOTIFICATION_EVENT_HOME_SECURITY).ToString.Replace("_DATA", "").Replace("_", " "))
				Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Clock : Return (CType(Event_Type, ZW_ConstantsEnums.NOTIFICATION_EVENT_CLOCK).ToString.Replace("_DATA", "").Replace("_", " "))
				Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.CO : Return CType(Event_Type, ZW_ConstantsEnums.NOTIFICATION_EVENT_CO_ALARM).ToString.Replace("_DATA", "").Replace("_", " ")
				Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.CO2 : Return CType(Event_Type, ZW_ConstantsEnums.NOTIFICATION_EVENT_CO2_ALARM).ToString.Replace("_DATA", "").Replace("_", " ")
				Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Emergency : Return CType(Event_Type, ZW_ConstantsEnums.NOTIFICATION_EVENT_EMERGENCY_ALARM).ToString.Replace("_DATA", "").Replace("_", " ")
				Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Heat : Return CType(Event_Type, ZW_ConstantsEnums.NOTIFICATION_EVENT_HEAT_ALARM).ToString.Replace("_DATA", "").Replace("_", " ")
				Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Power_Management : Return CType(Event_Type, ZW_ConstantsEnums.NOTIFICATION_EVENT_POWER_MANAGEMENT).ToString.Replace("_DATA", "").Replace("_", " ")
				Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Smoke : Return CType(Event_Type, ZW_ConstantsEnums.NOTIFICATION_EVENT_SMOKE_ALARM).ToString.Replace("_DATA", "").Replace("_", " ")
				Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.System : Return CType(Event_Type, ZW_ConstantsEnums.NOTIFICATION_EVENT_SYSTEM).ToString.Replace("_DATA", "").Replace("_", " ")
				Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Water : Return CType(Event_Type, ZW_ConstantsEnums.NOTIFICATION_EVENT_WATER_ALARM).ToString.Replace("_DATA", "").Replace("_", " ")
			End Select
			Return "Unknown Notification Type, Event is " & Event_Type.ToString
		End Get
	End Property
	''' <summary>
	''' True when the event's enum name ends in "_DATA", the same suffix that Notification_Event
	''' removes. An undefined event byte formats as digits and so gives False.
	''' </summary>
	Public ReadOnly Property Notification_Event_More_Data(ByVal Event_Type As Byte) As Boolean
		Get

			If mvarSomeType = 0 Then Return False
			Dim nt As ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE = mvarSomeType
			If Not System.Enum.IsDefined(GetType(ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE), nt) = True Then Return False

			Select Case nt
				Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.First : Return False
				Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Reserved : Return False
				Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Access_Control : Return CType(Event_Type, ZW_ConstantsEnums.NOTIFICATION_EVENT_ACCESS_CONTROL).ToString.ToUpper.EndsWith("_DATA")
				Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Home_Security : Return (CType(Event_Type, ZW_ConstantsEnums.NOTIFICATION_EVENT_HOME_SECURITY).ToString.ToUpper.EndsWith("_DATA"))
				Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Clock : Return (CType(Event_Type, ZW_ConstantsEnums.NOTIFICATION_EVENT_CLOCK).ToString.ToUpper.EndsWith("_DATA"))
				Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.CO : Return CType(Event_Type, ZW_ConstantsEnums.NOTIFICATION_EVENT_CO_ALARM).ToString.ToUpper.EndsWith("_DATA")
				Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.CO2 : Return CType(Event_Type, ZW_ConstantsEnums.NOTIFICATION_EVENT_CO2_ALARM).ToString.ToUpper.EndsWith("_DATA")
				Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Emergency : Return CType(Event_Type, ZW_ConstantsEnums.NOTIFICATION_EVENT_EMERGENCY_ALARM).ToString.ToUpper.EndsWith("_DATA")
				Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Heat : Return CType(Event_Type, ZW_ConstantsEnums.NOTIFICATION_EVENT_HEAT_ALARM).ToString.ToUpper.EndsWith("_DATA")
				Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Power_Management : Return CType(Event_Type, ZW_ConstantsEnums.NOTIFICATION_EVENT_POWER_MANAGEMENT).ToString.ToUpper.EndsWith("_DATA")
				Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Smoke : Return CType(Event_Type, ZW_ConstantsEnums.NOTIFICATION_EVENT_SMOKE_ALARM).ToString.ToUpper.EndsWith("_DATA")
				Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.System : Return CType(Event_Type, ZW_ConstantsEnums.NOTIFICATION_EVENT_SYSTEM).ToString.ToUpper.EndsWith("_DATA")
				Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Water : Return CType(Event_Type, ZW_ConstantsEnums.NOTIFICATION_EVENT_WATER_ALARM).ToString.ToUpper.EndsWith("_DATA")
			End Select
			Return False
		End Get
	End Property

#Region "Multi Channel"
	Public Multi_Channel_Endpoint_Caps As List(Of Class_NoObfuscation.MCPacket)
	Public Multi_Instance_Info As Class_NoObfuscation.MIPacket
#End Region

#Region "Sensor Multi Level"
	Public Sensor_Multilevel_Types() As ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type
#End Region

#Region "Sensor Alarms"
	Public Sensor_Alarm_Types() As ZW_ConstantsEnums.ZW_SENSOR_ALARM_TYPES
#End Region

#Region "Security"
	Public Set_Remote_Interface As Boolean = False
#End Region

#Region "Command Class Timed Interrupt"
	Public IgnorantNonListener As Boolean
	Public LevelChangeStart As Date
	Public LevelChangeDecrease As Boolean
	Public LevelChangeStartLevel As Integer
#End Region

#Region "Command Class Simple AV (experimental)"
	''' <summary>
	''' Starts at 1 for each new instance.
	''' </summary>
	Public SimpleAVSeqNumber As Byte = 1
#End Region

	Public SecuritySchemeDone As Boolean = False
End Class

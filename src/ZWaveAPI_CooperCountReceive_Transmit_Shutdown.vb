' Collects devices, scenes and scene-triggering event actions for a handheld remote, announces
' their counts in a 30-byte start message, and runs the receive side of the same data exchange.
' CRSADC_Count_Everything fills the caller's three sorted lists and count variables, caps the
' counts, sends the start message to RemoteNodeID and then waits on acknowledgements.
' Cooper_Remote_ReceiveApplicationData waits for a START, records which protocol form arrived, and
' then waits while the remote stays active. Both read shared replication fields (start flags,
' awake and started flags, ack and sync counters, protocol version) in 100 ms polling steps.
' Transmit frames a buffer onto TransmitQ, and ShutDown_ZWaveAPI stops the receive thread and
' closes the device handle.
Imports System.Collections.Concurrent
Imports System.Runtime.InteropServices
Imports System.Threading
Imports Microsoft.VisualBasic.Devices
Imports Scheduler
Imports Zensys.ZWave
Imports System.Text

Partial Friend Class ZWaveAPI


#Region "IO Serial Port Declarations"

#End Region



	''' <summary>
	''' Outputs go back through the ByRef lists and counts. Any failure after the network check sets
	''' ExitFlag, so the caller must test ExitFlag before using the lists or sending more data.
	''' </summary>
	Private Sub CRSADC_Count_Everything(ByRef ExitFlag As Boolean, ByRef RemoteNodeID As Integer, ByRef Send_Devices As SortedList, ByRef Send_Scenes As SortedList, ByRef Send_Events As SortedList,
	ByRef num_devices As Integer, ByRef num_scenes As Integer, ByRef num_events As Integer, ByRef Sig1 As Byte, ByRef Sig2 As Byte, ByRef Res As ControllerFunction, ByVal TheNode As Byte)

		Dim zdev As clsZWaveDevice = Nothing
		Dim tempstring As String = ""


		' Bytes 0 to 29 make up the start message, and buf.Length (30) is passed as the send
		' length.
		Dim buf(29) As Byte


		' This early return reports failure only through Res; ExitFlag is left as the caller set
		' it.
		If MyNetwork() Is Nothing Then
			Res.ErrorString = "ERROR, in CRSADC_Count_Everything, could not get a reference to the Z-Wave network object."
			Res.Status.Add("ERROR, in CRSADC_Count_Everything, could not get a reference to the Z-Wave network object.")
			Res.Result = False
			Exit Sub
		End If

		Try


			'Create a device list
			Dim colDevices As List(Of clsZWaveDevice)
			colDevices = MyNetwork.MyDevices()
			If colDevices IsNot Nothing AndAlso colDevices.Count > 0 Then
				' Send_Devices is not cleared first, so entries the caller already put in it stay
				' and count toward the device cap.
				For Each zdev In colDevices
					If zdev Is Nothing Then
						Continue For
					End If
					'Only send parent devices, not secondary devices
					If zdev.PARENT = False Then
						Continue For
					End If
					'Don't send the Z-Wave primary controller
					If zdev.ZWRoot.Node_Type = Zensys.ZWave.GenericDevices.Types.SystemController Then
						Continue For
					End If

					' The key is "A" plus the node ID padded to three digits, for example node 7
					' gives "A007". The padding keeps the sorted list in numeric node order up to
					' 999.
					tempstring = zdev.Node_ID.ToString
					tempstring = tempstring.PadLeft(3, "0"c)
					tempstring = "A" & tempstring

					Call LogDebug("COOPER SEND: Adding DEVICE " & DeviceName(zdev) & " to the queue to be sent, count will be " & (Send_Devices.Count + 1).ToString)
					Try
						' A node whose key is already present makes Add throw, and the empty Catch
						' ignores it, so each node is queued once.
						Send_Devices.Add(tempstring, zdev)
					Catch ex As Exception
					End Try
				Next
			End If

			'Create a scene list
			Dim scnl(255) As Boolean
			Dim scn As clsZWScene = Nothing
			Dim scndata As clsZWSceneData = Nothing
			' scnl marks the scene IDs already queued. It is indexed only after the 1 to 255 range
			' check below.
			For i = 0 To 255
				scnl(i) = False
			Next
			num_scenes = 0

			If MyNetwork.Scene_Count = 0 Then
				'No scenes to send
			Else
				For z = 0 To MyNetwork.Scene_Count_MinusOne
					scn = MyNetwork.Scene_Get_ByIndex(z)
					'Skip manual scenes and scenes without a name
					If scn IsNot Nothing AndAlso Not scn.IsManual Then
						If String.IsNullOrEmpty(scn.SceneName) Then
							Call LogDebug("COOPER SEND: Scene with ID " & scn.AspireScene.ToString & "/" & scn.HomeScene.ToString & " will not be sent: There is no scene name.")
							Continue For
						End If
						' Only scenes flagged InController with an ID from 1 to 255 go further.
						' And evaluates every operand, which is harmless here because none of them
						' has side effects.
						If scn.InController And scn.AspireScene > 0 And scn.AspireScene < 256 Then

							'Check for valid scene data
							If scn.AllSceneData_Array Is Nothing Then
								Call LogDebug("COOPER SEND: Scene " & scn.SceneName & " will not be sent: There is no scene data (1).")
								Continue For
							Else
								If scn.AllSceneData_Array.Length < 1 Then
									Call LogDebug("COOPER SEND: Scene " & scn.SceneName & " will not be sent: There is no scene data (2).")
									Continue For
								End If
							End If

							'Count the scene data elements that are not empty
							Dim nonempty_scenedata As Integer = 0
							' A scene with some Nothing entries is still sent, and each gap is
							' logged. Only a scene whose entries are all Nothing is dropped.
							For elem = 0 To scn.AllSceneData_Array.Length - 1
								scndata = scn.AllSceneData_Array(elem)
								If scndata IsNot Nothing Then
									nonempty_scenedata += 1
								Else
									Call LogDebug("COOPER SEND: Scene " & scn.SceneName & " has empty scene data at element " & elem.ToString)
								End If
							Next
							If nonempty_scenedata = 0 Then
								Call LogDebug("COOPER SEND: Scene " & scn.SceneName & " will not be sent: There is no valid scene data (3).")
								Continue For
							End If

							'OK, we really can proceed with this scene. 
							If scnl(scn.AspireScene) Then
								'There is already a scene with this ID in the queue
								Call LogDebug("COOPER SEND: Scene " & scn.SceneName & " will not be sent: There is already a scene using ID " & scn.AspireScene.ToString & " in the queue to be transferred.")
								' Scenes are visited in index order, so the first scene to claim
								' an ID keeps it, and every later scene with that ID is logged as
								' an error and skipped.
								Call LogError("Two Cooper Aspire scenes are using the same scene ID of " & scn.AspireScene.ToString & " - Scene """ & scn.SceneName & """ was NOT transferred to the controller.")
							Else
								scnl(scn.AspireScene) = True
								' The key begins with the scene name, so the sorted list orders
								' the queued scenes by name.
								tempstring = scn.SceneName & "_" & Util.GTS
								Call LogDebug("COOPER SEND: Adding SCENE " & scn.SceneName & " to the queue to be sent, count will be " & (num_scenes + 1).ToString)
								Try
									Send_Scenes.Add(tempstring, scn)
									num_scenes += 1
								Catch ex As Exception
									Call LogDebug("COOPER SEND: Scene " & scn.SceneName & " will not be sent: Exception adding it to the queue for transfer: " & ex.Message)
								End Try
							End If

						End If

					End If


				Next
			End If

			'Create a event list, events are limited to Z-Wave Actions to send scenes
			num_events = 0

			Dim ea As EvACT_ZWAVE = Nothing
			Dim scenefound As Boolean = False
			Dim scn2 As Cooper_Therm_Scene = Nothing
			Dim gotscene As Boolean = False
			Dim h As New HomeSeerAPI.IPlugInAPI.strTrigActInfo
			' An unset list time, or one older than 120 seconds, signals a refresh. Only the stale
			' case waits 1 second, and colActs is read below whether or not the refresh has
			' finished.
			If HSPI.ActionsListTime = Nothing Then
				HSPI.UpdateActionsList_ARE.Set()
			Else
				If DateTime.Now.Subtract(HSPI.ActionsListTime).TotalSeconds > 120 Then
					HSPI.UpdateActionsList_ARE.Set()
					Call DoWait(1000)
				End If
			End If

			If Util.colActs IsNot Nothing AndAlso Util.colActs.Count > 0 Then

				' Entries with no UID, no event reference, or DataIn shorter than 10 bytes are
				' skipped, and so is any entry that fails to deserialize into an action.
				For i = 0 To Util.colActs.Count - 1
					gotscene = False
					h = Util.colActs.GetByIndex(i)
					If h.UID < 1 Then
						Continue For
					End If
					If h.evRef < 1 Then
						'Not an event
						Continue For
					End If
					ea = Nothing

					If h.DataIn Is Nothing Then
						Continue For
					Else
						If h.DataIn.Length < 10 Then
							Continue For
						End If
					End If

					Try

						ea = New EvACT_ZWAVE(-1)
						If Not DeSerializeObject(h.DataIn, ea, "[CRSADC]", False) Then
							ea = Nothing
						End If

					Catch ex As Exception
						ea = Nothing
					End Try
					If ea Is Nothing Then
						Continue For
					End If

					' Only scene-on actions qualify. Their trimmed text must match the trimmed
					' name of a scene already in Send_Scenes exactly, case included.
					If ea.ZA_subtype = ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Scene_On Then
						If ea.ZA_string Is Nothing Then
							ea.ZA_string = ""
						End If
						If Not String.IsNullOrEmpty(ea.ZA_string.Trim) Then

							scenefound = False
							scn = Nothing
							If Send_Scenes.Count > 0 Then
								For z = 0 To Send_Scenes.Count - 1
									scn = Send_Scenes.GetByIndex(z)
									If scn IsNot Nothing Then
										If Not String.IsNullOrEmpty(scn.SceneName) Then
											If ea.ZA_string.Trim = scn.SceneName.Trim Then
												scenefound = True
												Exit For
											End If
										End If
									End If
								Next
							End If

							' scenefound is needed because, when nothing matches, scn still holds
							' the last scene the loop examined.
							If scenefound And scn IsNot Nothing Then
								If scn.InController And scn.AspireScene > 0 And scn.AspireScene < 256 Then
									gotscene = True
								End If
							End If
						End If
					End If

					If gotscene Then

						Try
							' The key is the event name, an underscore and the event reference,
							' for example "Night_42". A second matching action in the same event
							' makes Add throw, which is ignored, so each event is queued once.
							tempstring = hs.EventName(ea.evRef) & "_" & ea.evRef.ToString
						Catch ex As Exception
							tempstring = "Z-Wave Event Action for Event " & ea.evRef.ToString
						End Try

						Call LogDebug("COOPER SEND: Adding EVENT " & tempstring & " to the queue to be sent, count will be " & (Send_Events.Count + 1).ToString)
						Try
							Send_Events.Add(tempstring, ea)
						Catch ex As Exception
						End Try
					End If

				Next
			End If


			' The cap on devices is applied without a warning, unlike the caps on events and
			' scenes. Each count is later stored in a single byte.
			If Send_Devices.Count > 231 Then
				num_devices = 231
			Else
				num_devices = Send_Devices.Count
			End If

			Call LogInfo(": Preparing to send " & num_devices.ToString & " devices to the Cooper controller.", Res)


			If Send_Events.Count > 32 Then
				num_events = 32
				Call LogWarning("Too many events configured for remote, only 32 are supported, only copying the first 32.")
				Res.Status.Add("Too many events configured for remote, only 32 are supported, only copying the first 32.")
			Else
				num_events = Send_Events.Count
			End If

			Call LogInfo(": Preparing to send " & num_events.ToString & " events to the Cooper controller.", Res)

			If Send_Scenes.Count > 64 Then
				num_scenes = 64
				Call LogWarning("Too many scenes configured for remote, only 64 are supported, only copying the first 64.")
				Res.Status.Add("Too many scenes configured for remote, only 64 are supported, only copying the first 64.")
			Else
				num_scenes = Send_Scenes.Count
			End If

			Call LogInfo(": Preparing to send " & num_scenes.ToString & " scenes to the Cooper controller.", Res)

			'Create a thermostat list

			Cooper_Remote_GetThermObjects_For_Sending()

			' Cooper_Remote_GetThermObjects_For_Sending fills the shared
			' CooperReplication_Thermostats. When that list is missing or empty, a warning is
			' logged but the transfer carries on.
			If CooperReplication_Thermostats IsNot Nothing AndAlso CooperReplication_Thermostats.Count > 0 Then
				Call LogDebug("COOPER SEND: There are " & CooperReplication_Thermostats.Count.ToString & " thermostat devices in the system.")
			End If
			Dim nothermostats As Boolean = False
			If CooperReplication_Thermostats Is Nothing Then
				Call LogDebug("COOPER SEND: Error, Cannot send thermostats - unable to get thermostat properties from the Z-Wave Thermostat devices (1).")
				nothermostats = True
			Else
				If CooperReplication_Thermostats.Count < 1 Then
					Call LogDebug("COOPER SEND: Error, Cannot send thermostats - unable to get thermostat properties from the Z-Wave Thermostat devices (2).")
					nothermostats = True
				End If
			End If


			If nothermostats Then
				Call LogWarning("Cooper Replication: There are no Z-Wave thermostats found in the system.  Thermostat capabilities messages will NOT be transmitted.")
				Res.Status.Add("Cooper Replication: There are no Z-Wave thermostats found in the system.  Thermostat capabilities messages will NOT be transmitted.")
			End If


			If CooperReplication_Thermostats IsNot Nothing AndAlso CooperReplication_Thermostats.Count > 0 Then
				Call LogDebug("COOPER SEND: Send count is " & num_devices.ToString & " devices (including " & CooperReplication_Thermostats.Count.ToString & " thermostats), " & num_scenes.ToString & " scenes, and " & num_events.ToString & " events.")
				Call LogInfo(": Preparing to send " & CooperReplication_Thermostats.Count.ToString & " thermostats to the Cooper controller.", Res)
			Else
				Call LogDebug("COOPER SEND: Send count is " & num_devices.ToString & " devices, " & num_scenes.ToString & " scenes, and " & num_events.ToString & " events.")
			End If


			' Bytes 3 and 4 carry the caller's Sig1 and Sig2, and bytes 6 to 8 carry the counts.
			' The caps of 231, 32 and 64 keep each count within a Byte.
			buf(0) = &H91
			buf(1) = 0
			buf(2) = &H1A

			buf(3) = Sig1
			buf(4) = Sig2

			buf(5) = 6
			buf(6) = num_devices
			buf(7) = num_events
			buf(8) = num_scenes
			buf(9) = 0

			' With Step 4, i takes the values 0, 4, 8 and 12, which writes the same four bytes
			' into 10 to 13, 14 to 17, 18 to 21 and 22 to 25.
			For i = 0 To 15 Step 4

				buf(10 + i) = &H3
				buf(11 + i) = &HFC
				buf(12 + i) = 0
				buf(13 + i) = 60

			Next
			buf(26) = 0
			buf(27) = 0
			buf(28) = 0
			buf(29) = 0


			Call LogDebug("\/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ ")

			Call LogDebug("COOPER SEND: Sending initial (start) message.")


			' Cooper_Ack_Count_Match is called before each wait and after each acknowledgement is
			' seen, so each wait for Cooper_Ack_Received starts from a matched count.
			Call Cooper_Ack_Count_Match()

			' When the send fails, the error status is set, the replication flags are reset and
			' ExitFlag is raised before returning.
			If Not FUNC_ID_ZW_SEND_DATA_BooleanWait(RemoteNodeID, buf, buf.Length, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_REPLICATION, False) Then

				Call LogError("Sending replication data (initial message) to remote")

				m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_APP_INFO_ERROR
				Call LogDebug("Reset Replication Flags Call 19")
				Call Reset_Replication_Flags()
				ExitFlag = True
				Exit Sub
			Else

				' Cooper_Ack_or_Sleep receives Res.APITarget and must succeed before any later
				' step runs.
				If Not Cooper_Ack_or_Sleep(Res.APITarget) Then
					Call LogError(": (ACK) Sending replication data (initial message) to remote", Res)
					m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_APP_INFO_ERROR
					Call LogDebug("Reset Replication Flags Call 19B")

					Call Reset_Replication_Flags()
					ExitFlag = True
					Exit Sub
				End If

				Dim blockresetstopwatch As New Stopwatch

				' The extra waits happen only when the receive session recorded the newer protocol
				' form.
				If CooperReplication_ProtocolVer = ZW_ConstantsEnums.CooperReplication_VersionEnum.z_1_1_3_or_More Then


					Call LogDebug("\/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ ")
					Call LogDebug("Cooper Replication - Sending LOCATION THERMOSTAT query message.")

					CooperReplication_LocTherm = False
					Call Cooper_Ack_Count_Match()
					blockresetstopwatch.Start()
					' Polls every 100 ms for about 5 seconds. An acknowledgement sets
					' CooperReplication_LocTherm, and a timeout leaves it False without counting
					' as an error.
					Do
						If Cooper_Ack_Received() Then
							Call Cooper_Ack_Count_Match()
							CooperReplication_LocTherm = True
							Exit Do
						End If
						DoWait(100)
						If blockresetstopwatch.ElapsedMilliseconds > 4999 Then
							Call LogDebug("Cooper Replication - ACK to Location/Thermostat message NOT received in time - FALSE assumed.")
							Exit Do
						End If
					Loop
					blockresetstopwatch.Stop()

					If CooperReplication_LocTherm Then
						Call LogDebug("\/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ ")
						Call LogDebug("Cooper Replication - Sending RESET message (Locations and Thermostats supported)")

						Call Cooper_Ack_Count_Match()
						blockresetstopwatch.Reset()
						blockresetstopwatch.Start()

						Dim lastsec As Integer = 0
						' This wait allows about 20 seconds. Unlike the previous wait, a timeout
						' here resets the flags and ends the transfer.
						Do
							If Cooper_Ack_Received() Then
								Call Cooper_Ack_Count_Match()
								Exit Do
							End If
							DoWait(100)
							' Convert.ToInt32 rounds to the nearest whole number, so 600 ms gives
							' 1. The "still waiting" line is therefore logged about once per
							' second, starting after roughly half a second.
							Dim elapsedSec As Integer = Convert.ToInt32(blockresetstopwatch.ElapsedMilliseconds / 1000)
							If lastsec = elapsedSec Then
							Else
								lastsec = elapsedSec
								If lastsec > 0 Then
									Call LogDebug("Cooper Replication - Still waiting for ACK of controller RESET...")
								End If
							End If
							If blockresetstopwatch.ElapsedMilliseconds > 19999 Then
								Call LogDebug("Cooper Replication - ACK to RESET message NOT received in time.")
								Call LogError(": (ACK) Did not receive ACK after RESET from Cooper remote.", Res)
								m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_APP_INFO_ERROR
								Call LogDebug("Reset Replication Flags Call 22")
								Call Reset_Replication_Flags()
								ExitFlag = True
								Exit Sub
							End If
						Loop


					End If
				End If


			End If

		Catch ex As Exception
			' An exception here is logged, and ExitFlag and a failed Res.Result stop the transfer.
			Call LogError(": Error sending application data to remote control(CRSADC_Count_Devices=" & Erl().ToString & "): " & ex.Message, Res)
			' A failed Res.Result together with ExitFlag is how the caller learns of an exception
			' here.
			Res.Result = False
			ExitFlag = True
		End Try

	End Sub


	''' <summary>
	''' This is the session to receive application data from the remote. 
	''' </summary>
	''' <param name="Res"></param>
	''' <param name="TheNode"></param>
	''' <remarks></remarks>
	Friend Sub Cooper_Remote_ReceiveApplicationData(ByRef Res As ControllerFunction, ByVal TheNode As Byte)

		' Without Res or its APITarget, the method returns silently and leaves m_replicationStatus
		' unchanged.
		If Res Is Nothing Then
			Exit Sub
		End If
		If Res.APITarget Is Nothing Then
			Exit Sub
		End If

		Dim sa As New StringBuilder()

		' The sync and ack counters restart from zero at the beginning of every receive session.
		CooperReplication_Sync_Count = 0
		CooperReplication_Sync_Prior = 0
		CooperReplication_Ack_Count = 0
		CooperReplication_Ack_Prior = 0

		Call LogDebug("PROCEDURE: Cooper_Remote_ReceiveApplicationData")

		Dim result As Boolean
		' When the remote is not of this kind, the receive counts as complete, so the replication
		' goes on without an exchange.
		If Not Res.CooperController Then
			Call LogDebug("Cooper Application Data Exchange is not enabled - exiting RECEIVE (1).")
			m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_APP_INFO_COMPLETE
			Exit Sub
		End If

		result = True

		CooperReplication_ProtocolVer = ZW_ConstantsEnums.CooperReplication_VersionEnum.z0_Unknown
		Res.Status.Add("Cooper Application Data Exchange: Receive - Waiting for START message from the Cooper controller...")

		Try

			Dim receivestart_sync As New Stopwatch
			Dim sync_time As New Stopwatch

			receivestart_sync.Start()

			Try

				Do

					'Check to see if the old style of handshake is being used to indicate Cooper remote is ready to receive.
					'This is supporting what seems to be a bug with version 1.1.2
					Try
						' A START of the old form counts if it arrived less than 20 seconds ago,
						' even if it came before this call began. This check runs before the
						' new-form flag is checked, so a recent old START takes precedence.
						Dim oldtime As TimeSpan = DateTime.Now.Subtract(CooperReplication_OldStartReceivedTime)
						If oldtime.TotalSeconds < 20 Then
							Call LogDebug("Cooper_Remote_ReceiveApplicationData - OLD format START message received " & oldtime.TotalSeconds.ToString & "s ago.")
							CooperReplication_ProtocolVer = ZW_ConstantsEnums.CooperReplication_VersionEnum.z_1_1_2_or_Less
							result = True
							Exit Do
						Else
							Call LogDebug("Last Cooper OLD Start signal received: " & CooperReplication_OldStartReceivedTime.ToString)
						End If
					Catch ex As Exception

					End Try

					If CooperReplication_NewStartReceived Then
						Call LogDebug("Cooper_Remote_ReceiveApplicationData - NEW format START message received.")
						CooperReplication_ProtocolVer = ZW_ConstantsEnums.CooperReplication_VersionEnum.z_1_1_3_or_More
						result = True
						Exit Do
					End If


					If CooperReplication_OldStartReceived Then
						Call LogDebug("Cooper_Remote_ReceiveApplicationData - OLD format START message received.")
						CooperReplication_ProtocolVer = ZW_ConstantsEnums.CooperReplication_VersionEnum.z_1_1_2_or_Less
						result = True
						Exit Do
					End If


					' The first pass logs immediately and starts sync_time. After that, the sync
					' status line repeats whenever more than 2 seconds have passed.
					If sync_time.IsRunning Then
						If sync_time.ElapsedMilliseconds > 2000 Then
							sync_time.Stop()

							Call LogDebug("Cooper_Remote_ReceiveApplicationData - Sending Sync message.")
							Res.Status.Add("Cooper Application Data Exchange: Receive - Sending SYNC Message...")

							sync_time.Reset()
							sync_time.Start()
						End If
					Else
						Call LogDebug("Cooper_Remote_ReceiveApplicationData - Sending Sync message.")
						Res.Status.Add("Cooper Application Data Exchange: Receive - Sending SYNC Message...")
						sync_time.Reset()
						sync_time.Start()
					End If

					DoWait(100)
					' The test is "more than 29 seconds", so the wait ends at about 30 seconds
					' with result False.
					If receivestart_sync.Elapsed.TotalSeconds > 29 Then
						result = False
						Call LogDebug("Cooper_Remote_ReceiveApplicationData - NEW format START message was NOT received in 30 seconds.")
						Exit Do
					End If
				Loop
			Catch ex As Exception
				Call LogError("Exception sending Sync signal to Cooper handheld controller: " & ex.Message)
				Call LogDebug("Exception sending Sync signal to Cooper handheld controller: " & ex.Message)
			End Try

			Call LogInfo(": TRANSFER-Receiving from the Cooper remote - waiting for FINISH message.", Res)

			Call LogDebug("Receiving from the Cooper remote - waiting for FINISH message.")


			' result is False only when no START was seen, because the handshake loop sets it True
			' on every exit path except the timeout.
			If result Then

				Res.Status.Add("Cooper Application Data Exchange: Receive - START message received, receiving data until FINISH received...")
				' So we won't keep turning if the remote ever goes to sleep...

				Dim awakestopwatch As New Stopwatch
				awakestopwatch.Start()
				'
				'now just wait
				If CooperReplication_Started Then
					Call LogDebug("Cooper_Remote_ReceiveApplicationData - WAITING for receive to finish, protocol is " & CooperReplication_ProtocolVer.ToString)
				Else
					Call LogDebug("Cooper_Remote_ReceiveApplicationData - ERROR - CooperReplication_Started is FALSE")
					result = False
				End If

				' Do...Loop While runs the body at least once, so the method waits at least 100 ms
				' even when CooperReplication_Started is already False.
				Do
					DoWait(100)
					'renew the wait timer when the remote has sent a message
					If CooperReplication_Awake Then
						CooperReplication_Awake = False
						awakestopwatch.Reset()
						awakestopwatch.Start()
					End If

					If awakestopwatch.Elapsed.TotalSeconds > 29 Then

						result = False
						Call LogDebug("Cooper_Remote_ReceiveApplicationData - RECEIVE has been inactive for 30 seconds - aborting.")
						Exit Do

					End If

				Loop While CooperReplication_Started

				Call LogDebug("CooperReplication_Old/NewStartReceived-1: ????/FALSE")

				' Only the new-form flag is cleared here. The old-form flag and the old-form START
				' time are left as they are.
				CooperReplication_NewStartReceived = False

			Else
				'we get here if either the START message was not received OR the remote PIM is NOT a Cooper control
				Res.Status.Add("Cooper Application Data Exchange: Receive - START message was not received after 30 seconds - ABORTING Cooper Data Exchange.")
				Res.ErrorString = "Cooper Application Data Exchange: Receive - START message was not received after 30 seconds - ABORTING Cooper Data Exchange."
				Res.Result = False
				Call LogDebug("CooperStatus is FALSE in ReceiveApplicationData")

				' This path returns without changing m_replicationStatus.
				Exit Sub
			End If

			' The final status is written only while Res still marks the remote as this kind of
			' controller.
			If Res.CooperController Then

				If result Then

					Res.Status.Add("Cooper Application Data Exchange: Receive - FINISHED receiving Cooper Application Data Successfully.")
					m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_APP_INFO_COMPLETE

				Else

					Res.Status.Add("Cooper Application Data Exchange: Receive - FAILED to receive Cooper Application Data successfully.")
					Res.ErrorString = "Cooper Application Data Exchange: Receive - FAILED to receive Cooper Application Data successfully."
					Res.Result = False
					m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_APP_INFO_ERROR

				End If
			End If

		Catch ex As Exception

			Res.ErrorString = "Exception receiving Cooper application data: " & ex.Message
			Res.Result = False
			Call LogError("Exception receiving Cooper application data: " & ex.Message)
			Call LogDebug("ERROR: Exception in ReceiveApplicationData: " & ex.Message)

		End Try


	End Sub


	''' <summary>
	''' buf2 is two bytes longer than count. For count 5, index 0 holds 1, indexes 1 to 5 hold
	''' buf(0) to buf(4), and index 6 holds the checksum of those five bytes.
	''' </summary>
	Private Function Transmit(buf() As Byte, count As Integer) As Boolean
		Dim tq As transmitq_item
		Dim buf2() As Byte
		Try
			'Now shift right to insert the start byte

			ReDim buf2(count + 1)

			buf2(0) = 1
			Array.Copy(buf, 0, buf2, 1, count)

			buf2(count + 1) = ComputeCheckSum(buf, 0, count)

			tq = New transmitq_item
			tq.buf = buf2
			tq.count = buf2.Length

			' True means the frame was queued, not that it was sent. Delivery depends on whatever
			' drains TransmitQ.
			TransmitQ.Enqueue(tq)

			Transmit = True

		Catch ex As Exception
			' When buf is Nothing, or count exceeds its length, Array.Copy throws and the method
			' ends up here, returning False.
			Call LogDebug("Exception in Transmit: " & ex.Message)
			Call LogError("Exception in transmit: " & ex.Message)
			If buf IsNot Nothing Then
				Call LogError("Transmit error buffer (count=" & count.ToString & "): " & Debug_Frame(buf))
			Else
				Call LogError("Transmit error, buffer was NOTHING")
			End If
			Transmit = False
		End Try


	End Function


#Region "Class Shutdown"

	''' <summary>
	''' ExitReceiveThread is set first so the receive thread can see it while the handle is being
	''' closed.
	''' </summary>
	Friend Sub ShutDown_ZWaveAPI()
		'Clean up and shutdown all operations related to this class

		ExitReceiveThread = True    'signal the receive thread to shutdown

		' The device handle is closed only for interfaces other than Ethernet, and only when
		' FT_Handle is not -1. Errors from the close are ignored.
		If gInterface.ZType = ZW_ConstantsEnums.ZwaveInterfaceType.ETHERNET Then

		Else
			Try
				' close the device handle
				If FT_Handle <> -1 Then FT_Close(FT_Handle)
			Catch ex As Exception

			End Try
		End If

		InitFull = False
		InitCOM = False


		' Sleeps in 10 ms steps for up to 10 seconds. If the thread is still alive after that,
		' shutdown returns anyway.
		Try
			'Wait for receive thread to complete -- shouldn't have to but just in case it is doing something
			If Not RThread Is Nothing Then
				If RThread.IsAlive Then
					Dim start_time As DateTime = DateTime.Now
					Do
						System.Threading.Thread.Sleep(10)
					Loop While RThread.IsAlive And DateTime.Now.Subtract(start_time).TotalSeconds < 10
				End If
			End If
		Catch ex As Exception

		End Try

	End Sub

#End Region

End Class

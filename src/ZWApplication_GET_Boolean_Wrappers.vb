Partial Friend Class ZWApplication

	''' <summary>
	''' <para> SENSOR_MULTILEVEL_SENSOR_MULTILEVEL_GET_Boolean() requests a Z-Wave Multilevel Sensor and parses the result 
	'''      into HomeSeer status and SENSOR_BINARY_TYPE_ARRAY variables. </para>
	''' <para>The zWaitOrNot parameter sets whether this function will wait for a response from the node before returning.
	'''       Possible values are ZW_WAIT and ZW_DO_NO_WAIT. </para>
	''' </summary>
	''' <param name="zd">The Z-Wave node </param>
	''' <param name="eWait">Determines if the function should wait for the node to return a response before returning.</param>
	''' <param name="Priority">Indicates whether or not this goes to the top of the queue or to the end.</param>
	''' <remarks></remarks>
	Friend Function SENSOR_MULTILEVEL_SENSOR_MULTILEVEL_GET_Boolean(ByRef zd As clsZWaveDevice, ByVal eWait As ZW_ConstantsEnums.eWaitOrNot, ByVal Priority As Boolean) As Boolean
		' A missing device or missing device data returns False without logging.
		If zd Is Nothing Then Return False
		If zd.ZWData Is Nothing Then Return False

		Dim zwNodeBucket As Byte() = Nothing

		' Checked for every version, even below 5 where the frame carries type and scale 0. A
		' device with no stored type is therefore never polled through this function.
		If zd.ZWData.ccs_Type < 1 Then
			Util.LogWarning("Z-Wave Multilevel Sensor device " & Util.DeviceName(zd.dvRef) & " is missing Sensor Type information - cannot update sensor status.")
			Util.LogDebug("Z-Wave Multilevel Sensor device " & Util.DeviceName(zd.dvRef) & " is missing Sensor Type information - cannot update sensor status.")
			Return False
		End If

		If ZWave_Utils.InvalidNode(zd.Node_ID) Then
			Util.LogError("Node ID from Parent or Child could not be established when attempting to get Sensor Multilevel data from " & Util.DeviceName(zd.dvRef))
			Return False
		End If

		zwNodeBucket = Nothing
		Util.LogDebug("Get_Set_SensorMultilevel is requesting the level for device " & Util.DeviceName(zd.dvRef) & ", Instance=" & zd.ZWData.CommandClass_Instance.ToString)
		' Versions below 5 get a frame with type 0 and scale 0; version 5 and up carry the stored
		' type and scale. The Sensor_Multilevel case in GetAllLevels_GetFrame applies the same
		' rule, and the two must stay in step.
		If zd.ZWData.CommandClass_Version < 5 Then
			' Get sensor type units
			zwNodeBucket = SENSOR_MULTILEVEL_SENSOR_MULTILEVEL_GET( _
			  zd.Node_ID, _
			  eWait, _
			  zd.ZWData.CommandClass_Instance, _
			  SENSOR_MULTILEVEL_SENSOR_MULTILEVEL_GET_Frame(zd.ZWData.CommandClass_Version, 0, 0), _
			  Priority)
		Else
			' Get sensor type units
			zwNodeBucket = SENSOR_MULTILEVEL_SENSOR_MULTILEVEL_GET( _
			  zd.Node_ID, _
			  eWait, _
			  zd.ZWData.CommandClass_Instance, _
			  SENSOR_MULTILEVEL_SENSOR_MULTILEVEL_GET_Frame(zd.ZWData.CommandClass_Version, zd.ZWData.ccs_Type, zd.ZWData.ccs_Scale), _
			  Priority)
		End If

		' A reply shorter than 5 bytes, or none at all, is a failure. When not waiting the
		' function still returns False; only the log lines are skipped.
		Dim bFail As Boolean = False
		If Not zwNodeBucket Is Nothing Then
			If zwNodeBucket.Length < 5 Then bFail = True
		Else
			bFail = True
		End If

		If bFail Then
			If eWait = ZW_ConstantsEnums.eWaitOrNot.Wait Then
				Util.LogWarning("Failed to get updated sensor information for " & Util.DeviceName(zd.dvRef) & ", Sensor: " & zd.ZWData.ccs_Type.ToString & ".")
			End If
			' Repeats the warning in the debug log only when gDebugLog is set.
			If eWait = ZW_ConstantsEnums.eWaitOrNot.Wait Then If gDebugLog Then Util.LogDebug("Failed to get updated sensor information for " & Util.DeviceName(zd.dvRef) & ", Sensor: " & zd.ZWData.ccs_Type.ToString & ".")
			Return False
		End If

		Return True
	End Function

	''' <summary>Used to get a Z-Wave Binary Switch or a Z-Wave Multilevel Switch. This function evaluates the information 
	''' about the node to determine which class of switch it is and issues the appropriate command.</summary>
	''' <param name="zd">The Z-Wave device that is to be changed. The DT (Device Type) string must be in the proper format to 
	''' identify the device as a Z-Wave device. Normally this is created by the Add-Device function</param>
	''' <param name="eWait">Determines if the function should wait for the node to return a response before returning.</param>
	''' <param name="Priority">Indicates whether or not this goes to the top of the queue or to the end.</param>
	Friend Function SWITCH_SWITCH_MULTILEVEL_BINARY_GET_Boolean(ByRef zd As clsZWaveDevice, _
																ByVal eWait As ZW_ConstantsEnums.eWaitOrNot, _
																ByVal Priority As Boolean, _
																Optional ByVal Data As Byte() = Nothing) As Boolean

		If zd Is Nothing Then Return False

		Dim bGetData As Boolean = False
		' A supplied Data of three or more bytes is treated as a reply already in hand. In that
		' case no request is sent, the node ID is not checked, and the function returns True.
		' Nothing or a shorter array sets bGetData and triggers a fresh GET.
		If Data IsNot Nothing Then
			If Data.Length < 3 Then bGetData = True
		Else
			bGetData = True
		End If

		If bGetData And zd.ZWData Is Nothing Then Return False

		Dim Node As Integer = zd.Node_ID
		' The node ID matters only when a request is about to be sent, so it is checked only then.
		If bGetData And ZWave_Utils.InvalidNode(Node) Then
			Util.LogDebug("GetSet_Switch called for " & Util.DeviceName(zd.dvRef) & " but the Node ID could not be found.")
			Return False
		End If

		If bGetData Then
			' Binary Switch passes True as the third argument. Every other command class, not only
			' Multilevel Switch, takes the False path.
			If zd.ZWData.CommandClass = Zensys.ZWave.CommandClasses.Types.Switch_Binary Then
				' MUST only call this when there is no other response expected, otherwise the driver will lock up!
				Data = SWITCH_SWITCH_MULTILEVEL_BINARY_GET(Node, eWait, True, zd.ZWData.CommandClass_Instance, Priority)
			Else
				' MUST only call this when there is no other response expected, otherwise the driver will lock up!
				Data = SWITCH_SWITCH_MULTILEVEL_BINARY_GET(Node, eWait, False, zd.ZWData.CommandClass_Instance, Priority)
			End If
		End If

		If Not Data Is Nothing Then
			If Data.Length < 3 Then
				Util.LogDebug("GetSet_Switch called for " & Util.DeviceName(zd.dvRef) & ", the request was made but the return was Nothing.")
				Return False
			Else
				Return True
			End If
		Else
			' A Nothing reply counts as success when not waiting and as failure when waiting. The
			' thermostat getters make no such distinction and treat Nothing as a failure either
			' way.
			If eWait = ZW_ConstantsEnums.eWaitOrNot.Wait Then
				Util.LogDebug("GetSet_Switch called for " & Util.DeviceName(zd.dvRef) & ", the request was made but the return was incomplete.")
				Return False
			Else
				Return True
			End If
		End If
	End Function

	''' <summary>
	''' <para>THERMOSTAT_THERMOSTAT_FAN_MODE_GET_Boolean(), gets the Thermostat fan mode as a boolean structure. </para>
	''' <para>The Data string can be used to pass in a prebuilt command to the Z-Wave network. If this Data string is Nothing or is
	'''         only 2 bytes long, then the command class will be determined by the DT (Device Type String) for the device 
	'''         HS_Device parameter and a prebuilt command of the appropriate length will be sent to the network</para>
	''' <para>The zWaitOrNot parameter sets whether this function will wait for a response from the node before returning.
	''' Possible values Are ZW_WAIT And ZW_DO_NO_WAIT. ZW_WAIT causes the driver to wait up to ZWaveTimeout (currently 30 seconds)
	'''        for a response from the Z-Wave node</para>
	''' </summary>
	''' <param name="zd">The Z-Wave node </param>
	''' <param name="eWait">Determines if the function should wait for the node to return a response before returning.</param>
	''' <param name="Priority">Indicates whether or not this goes to the top of the queue or to the end.</param>
	Friend Function THERMOSTAT_THERMOSTAT_FAN_MODE_GET_Boolean(ByRef zd As clsZWaveDevice, _
																 ByVal eWait As ZW_ConstantsEnums.eWaitOrNot, _
																 ByVal Priority As Boolean, _
																 Optional ByVal Data As Byte() = Nothing) As Boolean

		' Declared outside the Try so the Catch can include it in the log. It reads 0 if the
		' exception happens before it is assigned.
		Dim Node As Integer
		If zd Is Nothing Then Return False
		If zd.ZWData Is Nothing Then Return False

		Try
			Dim bGetData As Boolean = False
			If Data IsNot Nothing Then
				If Data.Length < 3 Then bGetData = True
			Else
				bGetData = True
			End If

			Node = zd.Node_ID
			If bGetData And ZWave_Utils.InvalidNode(Node) Then
				Util.LogDebug("GetSet_THERMOSTAT_FAN_MODE called for " & Util.DeviceName(zd.dvRef) & " but the Node ID could not be found.")
				Return False
			End If

			' Unlike the other thermostat getters, this call passes the whole device rather than
			' the node number.
			If bGetData Then Data = THERMOSTAT_THERMOSTAT_FAN_MODE_GET(zd, eWait, zd.ZWData.CommandClass_Instance, Priority)

			' Nothing is a failure here whatever eWait is, unlike in the switch getter.
			If Not Data Is Nothing Then
				If Data.Length < 3 Then
					Util.LogDebug("GetSet_THERMOSTAT_FAN_MODE called for " & Util.DeviceName(zd.dvRef) & ", the request was made but the return was Nothing.")
					Return False
				Else
					Return True
				End If
			Else
				Util.LogDebug("GetSet_THERMOSTAT_FAN_MODE called for " & Util.DeviceName(zd.dvRef) & ", the request was made but the return was incomplete.")
				Return False
			End If
		Catch ex As Exception
			Util.LogError("Exception getting THERMOSTAT FAN MODE for " & Util.DeviceName(zd.dvRef) & " (" & Node.ToString & ") Ex=" & ex.Message)
			Util.LogDebug("Exception getting THERMOSTAT FAN MODE for " & Util.DeviceName(zd.dvRef) & " (" & Node.ToString & ") Ex=" & ex.Message)
			Return False
		End Try

	End Function

	''' <summary>
	''' <para>THERMOSTAT_THERMOSTAT_FAN_STATE_GET_Boolean(), gets the Thermostat fan state as a boolean structure. </para>
	''' <para>The Data string can be used to pass in a prebuilt command to the Z-Wave network. If this Data string is Nothing or is
	'''         only 2 bytes long, then the command class will be determined by the DT (Device Type String) for the device 
	'''         HS_Device parameter and a prebuilt command of the appropriate length will be sent to the network</para>
	''' <para>The zWaitOrNot parameter sets whether this function will wait for a response from the node before returning.
	''' Possible values Are ZW_WAIT And ZW_DO_NO_WAIT. ZW_WAIT causes the driver to wait up to ZWaveTimeout (currently 30 seconds)
	'''        for a response from the Z-Wave node</para>
	''' </summary>
	''' <param name="zd">The Z-Wave node </param>
	''' <param name="eWait">Determines if the function should wait for the node to return a response before returning.</param>
	''' <param name="Priority">Indicates whether or not this goes to the top of the queue or to the end.</param>
	Friend Function THERMOSTAT_THERMOSTAT_FAN_STATE_GET_Boolean(ByRef zd As clsZWaveDevice, _
																 ByVal eWait As ZW_ConstantsEnums.eWaitOrNot, _
																 ByVal Priority As Boolean, _
																 Optional ByVal Data As Byte() = Nothing) As Boolean

		Dim Node As Integer
		If zd Is Nothing Then Return False
		If zd.ZWData Is Nothing Then Return False

		Try
			Dim bGetData As Boolean = False
			If Data IsNot Nothing Then
				If Data.Length < 3 Then bGetData = True
			Else
				bGetData = True
			End If

			Node = zd.Node_ID
			If bGetData And ZWave_Utils.InvalidNode(Node) Then
				Util.LogDebug("GetSet_THERMOSTAT_FAN_STATE called for " & Util.DeviceName(zd.dvRef) & " but the Node ID could not be found.")
				Return False
			End If

			If bGetData Then Data = THERMOSTAT_THERMOSTAT_FAN_STATE_GET(Node, eWait, zd.ZWData.CommandClass_Instance, Priority)

			If Not Data Is Nothing Then
				If Data.Length < 3 Then
					Util.LogDebug("GetSet_THERMOSTAT_FAN_STATE called for " & Util.DeviceName(zd.dvRef) & ", the request was made but the return was Nothing.")
					Return False
				Else
					Return True
				End If
			Else
				Util.LogDebug("GetSet_THERMOSTAT_FAN_STATE called for " & Util.DeviceName(zd.dvRef) & ", the request was made but the return was incomplete.")
				Return False
			End If
		Catch ex As Exception
			Util.LogError("Exception getting THERMOSTAT FAN STATE for " & Util.DeviceName(zd.dvRef) & " (" & Node.ToString & ") Ex=" & ex.Message)
			Util.LogDebug("Exception getting THERMOSTAT FAN STATE for " & Util.DeviceName(zd.dvRef) & " (" & Node.ToString & ") Ex=" & ex.Message)
			Return False
		End Try

	End Function

	''' <summary>
	''' <para>THERMOSTAT_THERMOSTAT_MODE_GET_Boolean(), gets the Thermostat mode as a boolean structure. </para>
	''' <para>The Data string can be used to pass in a prebuilt command to the Z-Wave network. If this Data string is Nothing or is
	'''         only 2 bytes long, then the command class will be determined by the DT (Device Type String) for the device 
	'''         HS_Device parameter and a prebuilt command of the appropriate length will be sent to the network</para>
	''' <para>The zWaitOrNot parameter sets whether this function will wait for a response from the node before returning.
	''' Possible values Are ZW_WAIT And ZW_DO_NO_WAIT. ZW_WAIT causes the driver to wait up to ZWaveTimeout (currently 30 seconds)
	'''        for a response from the Z-Wave node</para>
	''' </summary>
	''' <param name="zd">The Z-Wave node </param>
	''' <param name="eWait">Determines if the function should wait for the node to return a response before returning.</param>
	''' <param name="Priority">Indicates whether or not this goes to the top of the queue or to the end.</param>
	Friend Function THERMOSTAT_THERMOSTAT_MODE_GET_Boolean(ByRef zd As clsZWaveDevice, _
																 ByVal eWait As ZW_ConstantsEnums.eWaitOrNot, _
																 ByVal Priority As Boolean) As Boolean

		If zd Is Nothing Then Return False
		If zd.ZWData Is Nothing Then Return False

		Try
			If ZWave_Utils.InvalidNode(zd.Node_ID) Then
				Util.LogDebug("GetSet_THERMOSTAT_MODE called for " & Util.DeviceName(zd.dvRef) & " but the Node ID could not be found.")
				Return False
			End If

			Dim Data As Byte() = Nothing
			' Mode takes no prebuilt Data, so a request is always sent once the node ID is valid.
			Data = THERMOSTAT_THERMOSTAT_MODE_GET(zd.Node_ID, eWait, zd.ZWData.CommandClass_Instance, Priority)

			If Not Data Is Nothing Then
				If Data.Length < 3 Then
					Util.LogDebug("GetSet_THERMOSTAT_MODE called for " & Util.DeviceName(zd.dvRef) & ", the request was made but the return was Nothing.")
					Return False
				Else
					Return True
				End If
			Else
				Util.LogDebug("GetSet_THERMOSTAT_MODE called for " & Util.DeviceName(zd.dvRef) & ", the request was made but the return was incomplete.")
				Return False
			End If
		Catch ex As Exception
			Util.LogError("Exception getting THERMOSTAT MODE for " & Util.DeviceName(zd.dvRef) & " (" & zd.Node_ID.ToString & ") Ex=" & ex.Message)
			Util.LogDebug("Exception getting THERMOSTAT MODE for " & Util.DeviceName(zd.dvRef) & " (" & zd.Node_ID.ToString & ") Ex=" & ex.Message)
			Return False
		End Try

	End Function

	''' <summary>
	''' <para>THERMOSTAT_THERMOSTAT_OPERATING_STATE_GET_Boolean(), gets the Thermostat operating state as a boolean structure. </para>
	''' <para>The Data string can be used to pass in a prebuilt command to the Z-Wave network. If this Data string is Nothing or is
	'''         only 2 bytes long, then the command class will be determined by the DT (Device Type String) for the device 
	'''         HS_Device parameter and a prebuilt command of the appropriate length will be sent to the network</para>
	''' <para>The zWaitOrNot parameter sets whether this function will wait for a response from the node before returning.
	''' Possible values Are ZW_WAIT And ZW_DO_NO_WAIT. ZW_WAIT causes the driver to wait up to ZWaveTimeout (currently 30 seconds)
	'''        for a response from the Z-Wave node</para>
	''' </summary>
	''' <param name="zd">The Z-Wave node </param>
	''' <param name="eWait">Determines if the function should wait for the node to return a response before returning.</param>
	''' <param name="Priority">Indicates whether or not this goes to the top of the queue or to the end.</param>
	Friend Function THERMOSTAT_THERMOSTAT_OPERATING_STATE_GET_Boolean(ByRef zd As clsZWaveDevice, _
																 ByVal eWait As ZW_ConstantsEnums.eWaitOrNot, _
																 ByVal Priority As Boolean, _
																 Optional ByVal Data As Byte() = Nothing) As Boolean

		Dim Node As Integer
		If zd Is Nothing Then Return False
		If zd.ZWData Is Nothing Then Return False

		Try
			Dim bGetData As Boolean = False
			If Data IsNot Nothing Then
				If Data.Length < 3 Then bGetData = True
			Else
				bGetData = True
			End If

			Node = zd.Node_ID
			If bGetData And ZWave_Utils.InvalidNode(Node) Then
				Util.LogDebug("GetSet_THERMOSTAT_OPERATING_STATE called for " & Util.DeviceName(zd.dvRef) & " but the Node ID could not be found.")
				Return False
			End If

			If bGetData Then Data = THERMOSTAT_THERMOSTAT_OPERATING_STATE_GET(Node, eWait, zd.ZWData.CommandClass_Instance, Priority)

			If Not Data Is Nothing Then
				If Data.Length < 3 Then
					Util.LogDebug("GetSet_THERMOSTAT_OPERATING_STATE called for " & Util.DeviceName(zd.dvRef) & ", the request was made but the return was Nothing.")
					Return False
				Else
					Return True
				End If
			Else
				Util.LogDebug("GetSet_THERMOSTAT_OPERATING_STATE called for " & Util.DeviceName(zd.dvRef) & ", the request was made but the return was incomplete.")
				Return False
			End If
		Catch ex As Exception
			Util.LogError("Exception getting THERMOSTAT OPERATING STATE for " & Util.DeviceName(zd.dvRef) & " (" & Node.ToString & ") Ex=" & ex.Message)
			Util.LogDebug("Exception getting THERMOSTAT OPERATING STATE for " & Util.DeviceName(zd.dvRef) & " (" & Node.ToString & ") Ex=" & ex.Message)
			Return False
		End Try

	End Function

	''' <summary>
	''' <para>THERMOSTAT_THERMOSTAT_SETBACK_GET_Boolean(), gets the Thermostat setback as a boolean structure. </para>
	''' <para>The Data string can be used to pass in a prebuilt command to the Z-Wave network. If this Data string is Nothing or is
	'''         only 3 bytes long, then the command class will be determined by the DT (Device Type String) for the device 
	'''         HS_Device parameter and a prebuilt command of the appropriate length will be sent to the network</para>
	''' <para>The zWaitOrNot parameter sets whether this function will wait for a response from the node before returning.
	''' Possible values Are ZW_WAIT And ZW_DO_NO_WAIT. ZW_WAIT causes the driver to wait up to ZWaveTimeout (currently 30 seconds)
	'''        for a response from the Z-Wave node</para>
	''' </summary>
	''' <param name="zd">The Z-Wave node </param>
	''' <param name="eWait">Determines if the function should wait for the node to return a response before returning.</param>
	''' <param name="Priority">Indicates whether or not this goes to the top of the queue or to the end.</param>
	Friend Function THERMOSTAT_THERMOSTAT_SETBACK_GET_Boolean(ByRef zd As clsZWaveDevice, _
																 ByVal eWait As ZW_ConstantsEnums.eWaitOrNot, _
																 ByVal Priority As Boolean, _
																 Optional ByVal Data As Byte() = Nothing) As Boolean

		Dim Node As Integer
		If zd Is Nothing Then Return False
		If zd.ZWData Is Nothing Then Return False

		Try
			Dim bGetData As Boolean = False
			If Data IsNot Nothing Then
				' Setback uses a 4-byte minimum for both the supplied Data and the reply. The
				' other thermostat getters use 3.
				If Data.Length < 4 Then bGetData = True
			Else
				bGetData = True
			End If

			Node = zd.Node_ID
			If bGetData And ZWave_Utils.InvalidNode(Node) Then
				Util.LogDebug("GetSet_THERMOSTAT_SETBACK called for " & Util.DeviceName(zd.dvRef) & " but the Node ID could not be found.")
				Return False
			End If

			If bGetData Then Data = THERMOSTAT_THERMOSTAT_SETBACK_GET(Node, eWait, zd.ZWData.CommandClass_Instance, Priority)

			If Not Data Is Nothing Then
				If Data.Length < 4 Then
					Util.LogDebug("GetSet_THERMOSTAT_SETBACK called for " & Util.DeviceName(zd.dvRef) & ", the request was made but the return was Nothing.")
					Return False
				Else
					Return True
				End If
			Else
				Util.LogDebug("GetSet_THERMOSTAT_SETBACK called for " & Util.DeviceName(zd.dvRef) & ", the request was made but the return was incomplete.")
				Return False
			End If
		Catch ex As Exception
			Util.LogError("Exception getting THERMOSTAT SETBACK for " & Util.DeviceName(zd.dvRef) & " (" & Node.ToString & ") Ex=" & ex.Message)
			Util.LogDebug("Exception getting THERMOSTAT SETBACK for " & Util.DeviceName(zd.dvRef) & " (" & Node.ToString & ") Ex=" & ex.Message)
			Return False
		End Try

	End Function

	''' <summary>
	''' <para>THERMOSTAT_THERMOSTAT_SETPOINT_GET_Boolean(), requests the Thermostat Setpoint and reports success as a boolean value. </para>
	''' <para>The zWaitOrNot parameter sets whether this function will wait for a response from the node before returning.
	''' Possible values Are ZW_WAIT And ZW_DO_NO_WAIT. ZW_WAIT causes the driver to wait up to ZWaveTimeout (currently 30 seconds)
	'''        for a response from the Z-Wave node</para>
	''' </summary>
	''' <param name="zd">The Z-Wave node </param>
	''' <param name="eWait">Determines if the function should wait for the node to return a response before returning.</param>
	''' <param name="Priority">Indicates whether or not this goes to the top of the queue or to the end.</param>
	Friend Function THERMOSTAT_THERMOSTAT_SETPOINT_GET_Boolean(ByRef zd As clsZWaveDevice, _
																 ByVal eWait As ZW_ConstantsEnums.eWaitOrNot, _
																 ByVal Priority As Boolean) As Boolean

		If zd Is Nothing Then Return False
		If zd.ZWData Is Nothing Then Return False

		Try
			If ZWave_Utils.InvalidNode(zd.Node_ID) Then
				Util.LogDebug("GetSet_THERMOSTAT_SETPOINT called for " & Util.DeviceName(zd.dvRef) & " but the Node ID could not be found.")
				Return False
			End If

			Dim Data As Byte() = Nothing

			' A setpoint type below 1 ends the call with False and no log entry, before any frame
			' is built.
			If zd.ZWData.ccs_Type < 1 Then Return False

			Data = THERMOSTAT_THERMOSTAT_SETPOINT_GET(zd.Node_ID, _
														THERMOSTAT_THERMOSTAT_SETPOINT_GET_Frame(zd.ZWData.ccs_Type), _
														eWait, _
														zd.ZWData.CommandClass_Instance, _
														Priority)

			If Not Data Is Nothing Then
				' Setpoint replies need at least 5 bytes. On success control leaves the Try and
				' reaches the Return True below it.
				If Data.Length < 5 Then
					Util.LogDebug("GetSet_THERMOSTAT_SETPOINT called for " & Util.DeviceName(zd.dvRef) & ", the request was made but the return was Nothing.")
					Return False
				End If
			Else
				Util.LogDebug("GetSet_THERMOSTAT_SETPOINT called for " & Util.DeviceName(zd.dvRef) & ", the request was made but the return was incomplete.")
				Return False
			End If
		Catch ex As Exception
			Util.LogError("Exception getting THERMOSTAT SETPOINT for " & Util.DeviceName(zd.dvRef) & " (" & zd.Node_ID.ToString & ") Ex=" & ex.Message)
			Util.LogDebug("Exception getting THERMOSTAT SETPOINT for " & Util.DeviceName(zd.dvRef) & " (" & zd.Node_ID.ToString & ") Ex=" & ex.Message)
			Return False
		End Try

		Return True

	End Function

	''' <summary>
	''' <para>USER_CODE_USERS_NUMBER_GET_Real() gets the number of User Codes supported by the door lock.</para>
	''' <para>Possible errors: No additional error codes.</para>
	''' </summary>
	''' <param name="zd">The Z-Wave door lock node </param>
	''' <returns>The number of User Codes supported, or -1 if the device is not valid.</returns>
	''' <remarks></remarks>
	Friend Function USER_CODE_USERS_NUMBER_GET_Real(ByRef zd As clsZWaveDevice) As Integer
		' Returns -1 only for an unusable device. Otherwise the value from
		' USER_CODE_USERS_NUMBER_GET is returned unchanged, including 0.
		Dim bReport As Integer = 0
		If zd Is Nothing Then Return -1
		If zd.ZWData Is Nothing Then Return -1
		If ZWave_Utils.InvalidNode(zd.Node_ID) Then Return -1

		bReport = USER_CODE_USERS_NUMBER_GET(zd.Node_ID, zd.ZWData.CommandClass_Instance)

		' Only a positive count is stored. A result of 0 or less leaves the previous
		' User_Codes_Count in place.
		If bReport > 0 Then
			If gDebugLog Then Util.LogDebug("Device " & Util.DeviceName(zd) & " reports that it supports " & bReport.ToString & " user codes.")
			zd.ZWData.User_Codes_Count = bReport
		End If

		Return bReport

	End Function

	''' <summary>
	''' <para>VERSION_VERSION_GET_Real() asks the node for its version information and stores it with the device.</para>
	''' <para>Possible errors:  None </para>
	''' </summary>
	''' <param name="zd">The Z-Wave node </param>
	''' <param name="NoQueue">Indicates whether or not the Frame will be queued before sending</param>
	''' <returns>
	''' <para>The version information reported by the node</para>
	''' </returns>
	''' <remarks></remarks>
	Friend Function VERSION_VERSION_GET_Real(ByRef zd As clsZWaveDevice, Optional ByVal NoQueue As Boolean = False) As Class_NoObfuscation.ZWaveVersionInfo
		' An empty ZWaveVersionInfo, never Nothing, is returned on every early exit, so callers
		' can read its fields without a null check.
		Dim zwNodeBucket As New Class_NoObfuscation.ZWaveVersionInfo
		If zd Is Nothing Then Return zwNodeBucket
		If zd.ZWData Is Nothing Then Return zwNodeBucket

		Dim zwCLBucket As Byte() = Nothing
		Dim zwSCLBucket As Byte() = Nothing

		' Nodes that do not list the Version class are never queried and get the empty result.
		If zd.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.Version) = False Then Return zwNodeBucket

		Dim bSendSecure As Boolean = False
		' Manufacturer ID 59 passes True as the second argument of VERSION_VERSION_GET; every
		' other device passes False.
		If zd.ZWRoot.Manufacturer_ID = 59 Then bSendSecure = True
		zwNodeBucket = VERSION_VERSION_GET(zd.Node_ID, bSendSecure)
		' A zero _ZWave field is taken as no usable reply. Only a non-zero value is copied into
		' the root device and saved.
		If zwNodeBucket._ZWave <> 0 Then
			zd.ZWRoot.Node_Version_Info.CopyFrom(zwNodeBucket)
			' Finally save the Device information we have gathered
			Try
				' A failed save is ignored. The copy already made in memory and the returned value
				' are unaffected.
				Globals.DoDBConfigItem(Util.DBDoWhat.SaveZWDevice, zd, zd.dvRef)
			Catch ex As Exception

			End Try
		End If

		Return zwNodeBucket

	End Function

	''' <summary>
	''' <para>Builds a basic GET Frame based on the CC and current information about the device
	''' </para>
	''' </summary>
	''' <param name="zd">The Z-Wave node</param>
	''' <returns>A byte array containing the GET Frame for the CC</returns>
	Friend Function GetAllLevels_GetFrame(ByRef zd As clsZWaveDevice) As Byte()
		If zd Is Nothing Then Return Nothing
		If zd.ZWData Is Nothing Then Return Nothing
		Dim bType As Zensys.ZWave.CommandClasses.Types = zd.ZWData.CommandClass
		' Unknown command classes return Nothing before the Select is entered.
		If bType = Zensys.ZWave.CommandClasses.Types.Unknown Then Return Nothing

		Try
			Select Case zd.ZWData.CommandClass

				Case Zensys.ZWave.CommandClasses.Types.Alarm
					' NOTIFICATION_GET
					If zd.ZWData.CommandClass_Version < 2 Then
						' For manufacturer ID 59, only products whose decoded name is "cKPD" or
						' "cKPL" get a fixed V1 frame. Other products of that manufacturer ignore
						' ccs_Type and drop to the Alarm_Types fallback below.
						If zd.ZWRoot.Manufacturer_ID = 59 Then

							Dim strClass As String = ""
							strClass = mvarAPI.gZWave.Schlage_Decode(zd, ZW_ConstantsEnums.Schlage_Decode_Enum.Product)

							If Not String.IsNullOrEmpty(strClass) _
							Then If strClass.Trim = "cKPD" Or strClass.Trim = "cKPL" _
							Then Return NOTIFICATION_NOTIFICATION_GET_V1_Frame(144)
						Else
							' Request the last level after validating it against the device Physical_Type string
							If zd.ZWData.ccs_Type > 0 Then
								' Other version 1 devices use the stored ccs_Type only when it is
								' positive; otherwise the fallback below runs.
								Return NOTIFICATION_NOTIFICATION_GET_V1_Frame(zd.ZWData.ccs_Type)
							End If
						End If
					Else
						If zd.ZWData.ccs_Type > 0 Then
							' From version 2 on, ccs_Type is passed as both arguments of the V2
							' frame. A type of 0 or less falls through to the fallback.
							Return NOTIFICATION_NOTIFICATION_GET_V2_Frame(zd.ZWData.ccs_Type, zd.ZWData.ccs_Type)
						End If
					End If

					' This fallback runs when no frame was returned above. The first stored alarm
					' type is used, in a V2 or V1 frame to match the class version. If that entry
					' does not fit in a byte, CByte throws and the Catch below returns Nothing.
					If Not zd.ZWData.Alarm_Types Is Nothing Then
						If zd.ZWData.Alarm_Types.Length > 0 Then
							' Logged as a warning every time the fallback is taken, so frequent
							' polling repeats this entry.
							Util.LogWarning("Trying " & zd.ZWData.Alarm_Types(0).ToString & " for " & Util.DeviceName(zd))
							If zd.ZWData.CommandClass_Version > 1 Then
								Return NOTIFICATION_NOTIFICATION_GET_V2_Frame(CByte(zd.ZWData.Alarm_Types(0)), CByte(zd.ZWData.Alarm_Types(0)))
							Else
								Return NOTIFICATION_NOTIFICATION_GET_V1_Frame(CByte(zd.ZWData.Alarm_Types(0)))
							End If
						End If
					End If
					Return Nothing

				Case Zensys.ZWave.CommandClasses.Types.Barrier_Operator
					' A fixed two-byte frame built from literals; no device data goes into it.
					Return New Byte() {102, 2}


				Case Zensys.ZWave.CommandClasses.Types.Battery
					Return Zensys.ZWave.FrameGenerator.Zw_BatteryGetFrame

				Case Zensys.ZWave.CommandClasses.Types.Central_Scene
					' Not required here
					Return Nothing

				Case Zensys.ZWave.CommandClasses.Types.Climate_Control_Schedule
					Return Zensys.ZWave.FrameGenerator.Zw_ScheduleOverrideGetFrame

				Case Zensys.ZWave.CommandClasses.Types.Door_Lock
					Return Zensys.ZWave.FrameGenerator.Zw_DoorLockOperationGetFrame

				Case Zensys.ZWave.CommandClasses.Types.Door_Lock_Logging
					' Always built with argument 0; nothing stored on the device is used.
					Return DOOR_LOCK_LOGGING_DOOR_LOCK_LOGGING_GET_Frame(0)

				Case Zensys.ZWave.CommandClasses.Types.Lock
					Return Zensys.ZWave.FrameGenerator.Zw_LockGetFrame

				Case Zensys.ZWave.CommandClasses.Types.Meter
					' Only the stored scale is passed; the other two arguments are always 0.
					Return METER_METER_GET_Frame(zd.ZWData.ccs_Scale, 0, 0)

				Case Zensys.ZWave.CommandClasses.Types.Meter_Pulse
					Return Zensys.ZWave.FrameGenerator.Zw_MeterPulseGetFrame

				Case Zensys.ZWave.CommandClasses.Types.Sensor_Alarm
					Return Zensys.ZWave.FrameGenerator.Zw_SensorAlarmGetFrame(zd.ZWData.ccs_Type)

				Case Zensys.ZWave.CommandClasses.Types.Sensor_Binary
					Return Zensys.ZWave.FrameGenerator.Zw_SensorBinaryGetFrame

				Case Zensys.ZWave.CommandClasses.Types.Sensor_Multilevel
					If zd.ZWData.CommandClass_Version < 5 Then
						Return SENSOR_MULTILEVEL_SENSOR_MULTILEVEL_GET_Frame(zd.ZWData.CommandClass_Version, 0, 0)
					Else
						Return SENSOR_MULTILEVEL_SENSOR_MULTILEVEL_GET_Frame(zd.ZWData.CommandClass_Version, zd.ZWData.ccs_Type, zd.ZWData.ccs_Scale)
					End If

				Case Zensys.ZWave.CommandClasses.Types.Simple_AV_Control
					Return Nothing

				Case Zensys.ZWave.CommandClasses.Types.Switch_Binary
					Return Zensys.ZWave.FrameGenerator.Zw_SwitchBinaryGetFrame

				Case Zensys.ZWave.CommandClasses.Types.Switch_Multilevel
					Return Zensys.ZWave.FrameGenerator.Zw_SwitchMultilevelGetFrame

				Case Zensys.ZWave.CommandClasses.Types.Thermostat_SetPoint
					' Built from the stored ccs_Type as it stands.
					Return THERMOSTAT_THERMOSTAT_SETPOINT_GET_Frame(zd.ZWData.ccs_Type)

				Case Zensys.ZWave.CommandClasses.Types.Thermostat_Mode
					Return Zensys.ZWave.FrameGenerator.Zw_ThermostatModeGetFrame

				Case Zensys.ZWave.CommandClasses.Types.Thermostat_Setback
					Return Zensys.ZWave.FrameGenerator.Zw_ThermostatSetbackGetFrame

				Case Zensys.ZWave.CommandClasses.Types.Thermostat_OperatingState
					Return Zensys.ZWave.FrameGenerator.Zw_ThermostatOperatingStateGetFrame

				Case Zensys.ZWave.CommandClasses.Types.Thermostat_Fan_Mode
					Return Zensys.ZWave.FrameGenerator.Zw_ThermostatFanModeGetFrame

				Case Zensys.ZWave.CommandClasses.Types.Thermostat_Fan_State
					Return Zensys.ZWave.FrameGenerator.Zw_ThermostatFanStateGetFrame

				Case Else
					' Only command classes defined in the enum are logged as unsupported; any
					' other value returns Nothing silently. Central_Scene and Simple_AV_Control
					' also return Nothing, with no log entry.
					If System.Enum.IsDefined(GetType(Zensys.ZWave.CommandClasses.Types), zd.ZWData.CommandClass) Then
						Util.LogError("Building GET Frame for CC=" & Util.CleanZWCommandClass(zd.ZWData.CommandClass) & ", this CC is not supported for this function.")
					End If
					Return Nothing

			End Select

		Catch ex As Exception
			' After logging, control falls through to the final Return Nothing.
			Util.LogError("Exception in Get All Levels (Get Frame), Device=" & Util.DeviceName(zd) & ", Ex=" & ex.Message)
		End Try

		Return Nothing
	End Function

End Class

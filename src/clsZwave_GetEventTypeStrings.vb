' Turns Z-Wave device data and report codes into display text, and picks one representative
' command class for a device. Get_Single_Device_Command_Class looks the node up in its network
' through Globals.DM and returns the first accepted command class, checking non-secure classes
' before secure ones; COMMAND_CLASS_MARK means none was found. The type-string methods map enum
' values to labels, and a few manufacturer and product ID combinations override the generic label.
' Get_Notification_Event_String takes the base event name from the device's own data and, for some
' types and events, writes extra detail into the ByRef AdditionalData. Schlage_Decode builds
' product and version text from the device's manufacturer and version fields.
#Region "Imports"
Imports System.Text
Imports Zensys.ZWave.Xml.Application
Imports Zensys.ZWave
Imports System.Web.Script.Serialization
Imports System.Text.RegularExpressions
Imports HomeSeerAPI
#End Region
Partial Friend Class clsZwave
  ''' <summary>
  ''' Returns the first command class of the device's node that Valid_Device_Command_Class accepts,
  ''' scanning the non-secure list before the secure one, so a class accepted in both lists is
  ''' reported from the non-secure list. COMMAND_CLASS_MARK is the "nothing found" result for each
  ''' failure: a missing device, missing ZWData, no class flags on the root, no network for the
  ''' HomeID, an invalid node ID, or no accepted entry. Callers must test for that value rather than
  ''' for Nothing.
  ''' </summary>
  Private Function Get_Single_Device_Command_Class(ByRef zd As clsZWaveDevice) As CommandClasses.Types
    If (zd Is Nothing) Then
      Return CommandClasses.Types.COMMAND_CLASS_MARK
    ElseIf (zd.ZWData Is Nothing) Then
      Return CommandClasses.Types.COMMAND_CLASS_MARK
    ElseIf Not (zd.ZWRoot.Classes_Present Or zd.ZWRoot.Secure_Classes_Present) Then
      Return CommandClasses.Types.COMMAND_CLASS_MARK
    End If
    ' The supported-class arrays are held per node on the network object for this HomeID, not on
    ' the device, so a device whose HomeID has no network yields COMMAND_CLASS_MARK.
    Dim myNW As clsZWNetwork_V3dot0 = Globals.DM.Network_Get_30(zd.HomeID)
    If (myNW Is Nothing) Then Return CommandClasses.Types.COMMAND_CLASS_MARK
    Dim NID As Byte = zd.Node_ID
    ' Node_ID indexes the network's per-node arrays, so it is screened with InvalidNode before any
    ' of them are read.
    If ZWave_Utils.InvalidNode(NID) Then Return CommandClasses.Types.COMMAND_CLASS_MARK
    'Get the first supported, valid command class.
    If myNW.Classes_Present(NID) Then
      If myNW.Classes_Supported(NID) IsNot Nothing Then
        If myNW.Classes_Supported(NID).Length > 0 Then
          ' Entries are checked in array order. An array that is Nothing or empty is skipped
          ' without error, and control moves on to the secure list.
          For i As Integer = 0 To myNW.Classes_Supported(NID).Length - 1
            If (Valid_Device_Command_Class(myNW.Classes_Supported(NID)(i))) Then
              Return myNW.Classes_Supported(NID)(i)
            End If
          Next
        End If
      End If
    End If

    ' Secure classes are consulted only when no non-secure class was accepted. For example,
    ' non-secure {X rejected} and secure {Y accepted} returns Y.
    If myNW.Secure_Classes_Present(NID) Then
      If myNW.Classes_Supported_Secure(NID) IsNot Nothing Then
        If myNW.Classes_Supported_Secure(NID).Length > 0 Then
          For i As Integer = 0 To myNW.Classes_Supported_Secure(NID).Length - 1
            If Valid_Device_Command_Class(myNW.Classes_Supported_Secure(NID)(i)) Then
              Return myNW.Classes_Supported_Secure(NID)(i)
            End If
          Next
        End If
      End If
    End If
    Return CommandClasses.Types.COMMAND_CLASS_MARK
  End Function
  ''' <summary>
  ''' Overload for clsDevicesInfo with the same lookup as the clsZWaveDevice version. Here the
  ''' HomeID comes from CD.ZWRoot, and the presence test uses the network's per-node flags rather
  ''' than flags on the device root. A Nothing CD or ZWRoot, an unknown network, an invalid node or
  ''' no accepted class all give COMMAND_CLASS_MARK.
  ''' </summary>
  Private Function Get_Single_Device_Command_Class(ByRef CD As clsDevicesInfo) As CommandClasses.Types
    If (CD Is Nothing) Then
      Return CommandClasses.Types.COMMAND_CLASS_MARK
    ElseIf (CD Is Nothing) Then
      Return CommandClasses.Types.COMMAND_CLASS_MARK
    ElseIf (CD.ZWRoot Is Nothing) Then
      Return CommandClasses.Types.COMMAND_CLASS_MARK
    End If
    Dim myNW As clsZWNetwork_V3dot0 = Globals.DM.Network_Get_30(CD.ZWRoot.HomeID)
    If (myNW Is Nothing) Then Return CommandClasses.Types.COMMAND_CLASS_MARK
    Dim NID As Byte = CD.Node_ID
    If ZWave_Utils.InvalidNode(NID) Then Return CommandClasses.Types.COMMAND_CLASS_MARK
    ' Exits early when the network records neither class list for this node, so neither loop below
    ' runs.
    If Not (myNW.Classes_Present(NID) Or myNW.Secure_Classes_Present(NID)) Then Return CommandClasses.Types.COMMAND_CLASS_MARK
    'Get the first supported, valid command class.
    If myNW.Classes_Present(NID) Then
      If myNW.Classes_Supported(NID) IsNot Nothing Then
        If myNW.Classes_Supported(NID).Length > 0 Then
          For i As Integer = 0 To myNW.Classes_Supported(NID).Length - 1
            If Valid_Device_Command_Class(myNW.Classes_Supported(NID)(i)) Then
              Return myNW.Classes_Supported(NID)(i)
            End If
          Next
        End If
      End If
    End If
    If myNW.Secure_Classes_Present(NID) Then
      If myNW.Classes_Supported_Secure(NID) IsNot Nothing Then
        If myNW.Classes_Supported_Secure(NID).Length > 0 Then
          For i As Integer = 0 To myNW.Classes_Supported_Secure(NID).Length - 1
            If Valid_Device_Command_Class(myNW.Classes_Supported_Secure(NID)(i)) Then
              Return myNW.Classes_Supported_Secure(NID)(i)
            End If
          Next
        End If
      End If
    End If
    Return CommandClasses.Types.COMMAND_CLASS_MARK
  End Function
  ''' <summary>
  ''' Maps a sensor alarm type to a display label. cd is only read for GENERAL_PURPOSE_ALARM and may
  ''' be Nothing, in which case the generic label is used. Any value without a case, including
  ''' undefined enum values, returns "Unknown Type".
  ''' </summary>
  Friend Function Get_Alarm_Sensor_Type_String(AlarmType As ZW_ConstantsEnums.ZW_SENSOR_ALARM_TYPES, ByRef cd As clsDevicesInfo) As String
    Select Case AlarmType
      Case ZW_ConstantsEnums.ZW_SENSOR_ALARM_TYPES.CO_ALARM
        Return "Carbon Monoxide Alarm"
      Case ZW_ConstantsEnums.ZW_SENSOR_ALARM_TYPES.CO2_ALARM
        Return "Carbon Dioxide Alarm"
      Case ZW_ConstantsEnums.ZW_SENSOR_ALARM_TYPES.GENERAL_PURPOSE_ALARM
        If cd IsNot Nothing Then
          Select Case cd.Manufacturer_ID
            Case 271
              ' Only manufacturer 271 with product type 2048 and product ID 8193 or 4097 is
              ' relabelled. For example, type 2048 with ID 4097 gives "Vibration Sensor", while ID
              ' 4098 falls through to "General Purpose Alarm".
              If cd.Manufacturer_Prod_Type = 2048 And (cd.Manufacturer_Prod_ID = 8193 Or cd.Manufacturer_Prod_ID = 4097) Then
                Return "Vibration Sensor"
              End If
          End Select
        End If
        Return "General Purpose Alarm"
      Case ZW_ConstantsEnums.ZW_SENSOR_ALARM_TYPES.HEAT_ALARM
        Return "Heat Alarm"
      Case ZW_ConstantsEnums.ZW_SENSOR_ALARM_TYPES.RETURN_FIRST_ALARM_SUPPORTED
        Return "(First Supported Alarm)"
      Case ZW_ConstantsEnums.ZW_SENSOR_ALARM_TYPES.SMOKE_ALARM
        Return "Smoke Alarm"
      Case ZW_ConstantsEnums.ZW_SENSOR_ALARM_TYPES.WATER_LEAK_ALARM
        Return "Water Leak Alarm"
      Case Else
        Return "Unknown Type"
    End Select
  End Function
  ''' <summary>
  ''' Maps a notification type to a display label. cd is read only for Home_Security and may be
  ''' Nothing. Types without a case here, such as Reserved, return "Unknown Type".
  ''' </summary>
  Friend Function Get_Notification_Type_String(NotificationType As ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE, ByRef cd As clsDevicesInfo) As String
    Select Case NotificationType
      Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.First
        Return "(First Supported Notification)"
      Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Access_Control
        Return "Access Control Notification"
      Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Appliance
        Return "Appliance Notification"
      Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Clock
        Return "Alarm Clock"
      Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.CO
        Return "Carbon Monoxide Notification"
      Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.CO2
        Return "Carbon Dioxide Notification"
      Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Emergency
        Return "Emergency Notification"
      Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Heat
        Return "Heat Notification"
      Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Home_Health
        Return "Home Health Notification"
      Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Home_Security
        If cd IsNot Nothing Then
          Select Case cd.Manufacturer_ID
            Case 30
              ' Only manufacturer 30 with product type 4 and product ID 1 is relabelled "Motion
              ' Sensor"; any other device, or a Nothing cd, gets "Home Security".
              If cd.Manufacturer_Prod_Type = 4 And cd.Manufacturer_Prod_ID = 1 Then
                Return "Motion Sensor"
              End If
          End Select
        End If
        Return "Home Security"
      Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Power_Management
        Return "Power Management Notification"
      Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Smoke
        Return "Smoke Notification"
      Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.System
        Return "System Notification"
      Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Water
        Return "Water Notification"
      Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Siren
        Return "Siren Notification"
      Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Water_Valve
        Return "Water Valve Notification"
      Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Weather_Alarm
        Return "Weather Alarm Notification"
      Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Irrigation
        Return "Irrigation Notification"
      Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Gas_Alarm
        Return "Gas Alarm Notification"
      Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Pest_Control
        Return "Pest Control Notification"
      Case Else
        Return "Unknown Type"
    End Select
  End Function
  ''' <summary>
  ''' Returns the base name of a notification event and, through ByRef AdditionalData, optional
  ''' detail decoded from EVParms such as a location, user number, state or duration. The requested
  ''' type must be defined, must not be Reserved, and must be either First or equal to the device's
  ''' ccs_Type; otherwise an explanatory message string is returned instead of an event name.
  ''' AdditionalData is only reset when it comes in as Nothing, so paths that never assign it leave
  ''' the caller's previous text in place.
  ''' </summary>
  Friend Function Get_Notification_Event_String(ByRef zd As clsZWaveDevice, Notification_Type As ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE, Notification_Event As Byte, EVParms As Byte(), ByRef AdditionalData As String) As String
    ' zd and zd.ZWData are tested first because the type checks below read zd.ZWData.ccs_Type.
    If zd Is Nothing Then Return "Notification Event Invalid Device Passed"
    If zd.ZWData Is Nothing Then Return "Notification Event Invalid Device Data Passed"
    If Not [Enum].IsDefined(GetType(ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE), Notification_Type) Then Return "Notification Event Invalid Notification Type"
    If Notification_Type = ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Reserved Then Return "Notification Event Invalid Notification Type"
    ' First is accepted as a wildcard and is replaced by the device's own ccs_Type once the event
    ' name is read, so the type-specific parsing below runs against the device's type.
    If Notification_Type <> ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.First AndAlso Notification_Type <> zd.ZWData.ccs_Type Then
      Return "Notification Event Device Notification Type does not match Notification Report Type"
    End If
    Dim ReturnString As String = "(ERROR)"    'our base notification event name, may specify location.
    Dim MoreData As Boolean = False           'if set, location...etc are given.
    Dim LocationName As String = ""           'if set, this is the location/user/phone number..etc string for the notification.


    If AdditionalData Is Nothing Then AdditionalData = ""
    Try
      Try 'get the return string from the zject.
        ' Notification_Event and Notification_Event_More_Data are both indexed by the event byte.
        ' If either throws, the name becomes the exception text and MoreData is forced False, so
        ' that text is returned at once with no further parsing.
        ReturnString = zd.ZWData.Notification_Event(Notification_Event)
        If Notification_Type = ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.First Then
          Notification_Type = zd.ZWData.ccs_Type
        End If
        MoreData = zd.ZWData.Notification_Event_More_Data(Notification_Event)
      Catch ex As Exception
        ReturnString = "Exception getting the event notification name: " & ex.Message
        MoreData = False
      End Try
      ' Extra parsing happens only when the device data says the event carries more data and at
      ' least one parameter byte arrived. Otherwise the bare name is returned and AdditionalData
      ' keeps its incoming value.
      If Not MoreData Then Return ReturnString
      If EVParms Is Nothing Then Return ReturnString
      If EVParms.Length < 1 Then Return ReturnString

      'Further parsing for special events
      Select Case Notification_Type
        Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Access_Control
          'Below applies to Schlage Locks as no other manufacturer has commingled the Access Control notifications for error and user wide usage
          'For EVParms(0) between 1 and 128,  then it is an error code.  Otherwise it is a user number.
          'There is no location field sent back in the access control notification.  Having this commingling of data
          '  was very annoying so, I added in this parsing to determine what the EVParms(0) represents.
          If zd.ZWRoot.Manufacturer_ID = 59 AndAlso EVParms.Length = 1 Then
            If Not EVParms Is Nothing Then
              If EVParms.Length = 1 Then
                ' For manufacturer 59, a single parameter byte is always shown as a user number
                ' and the event-specific decoding below is skipped. For example, EVParms {5} gives
                ' " User 5".
                AdditionalData = " User " & EVParms(0).ToString
                Return ReturnString
              End If
            End If
          End If

          ' The event byte is reinterpreted as the access control event enum; events without a
          ' case below return only the name.
          Select Case CType(Notification_Event, ZW_ConstantsEnums.NOTIFICATION_EVENT_ACCESS_CONTROL)
            ' For the two manual lock events only the low byte EVParms(2) is shown as the user, so
            ' {0, 0, 7} gives " User 7". With fewer than three bytes the index throws, and the
            ' outer Catch returns "Notification Event Exception: ..." in place of the name.
            Case ZW_ConstantsEnums.NOTIFICATION_EVENT_ACCESS_CONTROL.Manual_Lock_Operation_by_Key_Cylinder_or_Thumb_turn, _
                 ZW_ConstantsEnums.NOTIFICATION_EVENT_ACCESS_CONTROL.Manual_Unlock_Operation_by_Key_Cylinder_or_Thumb_turn
              'For these events, EVParms(0) contains the Local RFID Tag ID
              'For these events, EVParms(1) contains the MSB  Source Node ID (high byte)
              'For these events, EVParms(2) contains the LSB Source Node ID (low byte)
              'Source Node ID = 0000 if originated at a remote                       
              AdditionalData = " User " & EVParms(2).ToString
              Return ReturnString
            ' Only state bytes 0 and 255 are labelled; any other byte leaves AdditionalData as it
            ' came in, and the name is returned either way.
            Case ZW_ConstantsEnums.NOTIFICATION_EVENT_ACCESS_CONTROL.Barrier_Initializing_DATA
              'This event has the following parameters:
              '1.	one byte containing the state of the initialization process
              'Possible values:
              '0 - Initialization Process Complete
              '255 - Performing a Process 
              If EVParms(0) = 0 Then
                AdditionalData = " Process Complete"
              ElseIf EVParms(0) = 255 Then
                AdditionalData = " Performing Process"
              End If
              Return ReturnString
            ' The byte holds seconds below 128 and minutes from 128 up, counted from 127. For
            ' example, 45 gives a 45 second TimeSpan and 130 gives 130 - 127 = 3 minutes; both are
            ' rendered by FormatTimeSpan.
            Case ZW_ConstantsEnums.NOTIFICATION_EVENT_ACCESS_CONTROL.Barrier_Motor_Time_Limit_Exceeded_DATA
              'This event has the following parameters:
              '1.	one byte containing either the number of seconds or number of minutes that the 
              '   motor was running before it reached the time limit.
              If EVParms(0) < 128 Then
                Dim ts As New TimeSpan(0, 0, CInt(EVParms(0)))
                AdditionalData = FormatTimeSpan(ts, True, True, False)
              Else
                Dim ts As New TimeSpan(0, CInt(EVParms(0)) - 127, 0)
                AdditionalData = FormatTimeSpan(ts, True, True, False)
              End If
            ' Like the motor case, this case and the other barrier cases below leave the inner
            ' Select without returning and reach the Return ReturnString after the outer Select.
            ' State bytes other than 0 and 255 leave AdditionalData unchanged.
            Case ZW_ConstantsEnums.NOTIFICATION_EVENT_ACCESS_CONTROL.Barrier_Safety_Beam_Obstacle_DATA
              'This event has the following parameters:
              '1.	one byte containing the state of the Safety Beam Obstacle.
              'Possible values:
              '0 - No Obstruction
              '255 - Obstruction
              If EVParms(0) = 0 Then
                AdditionalData = " No Obstruction"
              ElseIf EVParms(0) = 255 Then
                AdditionalData = " Obstruction"
              End If
            ' A sensor ID of 0 is shown as " Sensor Not Defined", and any other byte as its
            ' number, so 3 gives " Sensor ID=3". Only EVParms(0) is read, so further parameter
            ' bytes are ignored.
            Case ZW_ConstantsEnums.NOTIFICATION_EVENT_ACCESS_CONTROL.Barrier_Sensor_Low_Battery_Warning_DATA
              'This event has the following parameters:
              '1.	one byte containing the Supervisory Sensor ID or Beam Sensor ID with low battery condition.
              '   The value 0 indicates no sensor is in low battery condition.
              '2.	Additional parameters may follow for SDS13240-6 Special Parameters.
              If EVParms(0) = 0 Then
                AdditionalData = " Sensor Not Defined"
              Else
                AdditionalData = " Sensor ID=" & CInt(EVParms(0))
              End If
            Case ZW_ConstantsEnums.NOTIFICATION_EVENT_ACCESS_CONTROL.Barrier_Sensor_Not_Detected_Supervisory_Error_DATA
              'This event has the following parameters:
              '1.	one byte containing the Supervisory Sensor ID or Beam Sensor ID that is not detected. 
              '   The value 0 indicates no sensor is defined.
              '2.	Additional parameters may follow for General parameters.
              If EVParms(0) = 0 Then
                AdditionalData = " Sensor Not Defined"
              Else
                AdditionalData = " Sensor ID=" & CInt(EVParms(0))
              End If
            Case ZW_ConstantsEnums.NOTIFICATION_EVENT_ACCESS_CONTROL.Barrier_Vacation_Mode_DATA
              'This event has the following parameters:
              '1.	one byte containing the state of Vacation Mode Status.
              'Possible values:
              '0 - Vacation Mode is disabled
              '255 - Vacation Mode is enabled
              If EVParms(0) = 0 Then
                AdditionalData = " Disabled"
              ElseIf EVParms(0) = 255 Then
                AdditionalData = " Enabled"
              End If

            ' Other access control events keep only the name, even when parameter bytes were sent.
            Case Else
              Return ReturnString
          End Select

        ' Clock event 3 reads three bytes as hours, minutes and seconds, so {1, 30, 0} gives a
        ' 1:30:00 TimeSpan that is formatted after a leading space. Fewer than three bytes gives "
        ' (Bad Time Provided)". Other clock events fall out of the Select to the final return with
        ' AdditionalData untouched.
        Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Clock
          'Standard notification data as per spec.
          If Notification_Event = 3 Then
            If EVParms.Length < 3 Then
              AdditionalData = " (Bad Time Provided)"
              Return ReturnString
            End If
            Dim ts As New TimeSpan(EVParms(0), EVParms(1), EVParms(2))
            AdditionalData = " " & FormatTimeSpan(ts, True, True, False)
            Return ReturnString
          End If
        ' For CO, event 1 reads EVParms as a location name and event 3 reads the first byte as a
        ' test result: 1 gives OK, 2 gives FAILED, and anything else clears AdditionalData. Every
        ' other CO event returns only the name. A location that is Nothing or only whitespace is
        ' not shown, and AdditionalData then keeps its incoming value.
        Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.CO
          'location and test
          If Notification_Event = 1 Then
            LocationName = ZWave_Utils.Convert_ZWave_Name(EVParms)
            If LocationName IsNot Nothing Then
              If Not String.IsNullOrEmpty(LocationName.Trim) Then
                AdditionalData = " Location " & LocationName
              End If
            End If
            Return ReturnString
          ElseIf Notification_Event = 3 Then
            'test result
            If EVParms IsNot Nothing Then
              If EVParms.Length > 0 Then
                Select Case EVParms(0)
                  Case 1
                    AdditionalData = ", Test OK"
                  Case 2
                    AdditionalData = ", Test FAILED"
                  Case Else
                    AdditionalData = ""
                End Select
              Else
                AdditionalData = ""
              End If
            Else
              AdditionalData = ""
            End If
          Else
            Return ReturnString
          End If
        ' The CO2 branch repeats the CO decoding with the same event numbers and texts.
        Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.CO2
          If Notification_Event = 1 Then
            LocationName = ZWave_Utils.Convert_ZWave_Name(EVParms)
            If LocationName IsNot Nothing Then
              If Not String.IsNullOrEmpty(LocationName.Trim) Then
                AdditionalData = " Location " & LocationName
              End If
            End If
            Return ReturnString
          ElseIf Notification_Event = 3 Then
            'test result
            If EVParms IsNot Nothing Then
              If EVParms.Length > 0 Then
                Select Case EVParms(0)
                  Case 1
                    AdditionalData = ", Test OK"
                  Case 2
                    AdditionalData = ", Test FAILED"
                  Case Else
                    AdditionalData = ""
                End Select
              Else
                AdditionalData = ""
              End If
            Else
              AdditionalData = ""
            End If
          Else
            Return ReturnString
          End If

        ' Only the three listed heat events have their parameters read as a location; the rest
        ' return the bare name.
        Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Heat
          'Temperature notifications
          Select Case CType(Notification_Event, ZW_ConstantsEnums.NOTIFICATION_EVENT_HEAT_ALARM)
            Case ZW_ConstantsEnums.NOTIFICATION_EVENT_HEAT_ALARM.Overheat_Detected_DATA, _
                 ZW_ConstantsEnums.NOTIFICATION_EVENT_HEAT_ALARM.Rapid_Temperature_Rise_DATA, _
                 ZW_ConstantsEnums.NOTIFICATION_EVENT_HEAT_ALARM.Under_Heat_Detected_DATA
              LocationName = ZWave_Utils.Convert_ZWave_Name(EVParms)
              If LocationName IsNot Nothing Then
                If Not String.IsNullOrEmpty(LocationName.Trim) Then
                  AdditionalData = " Location " & LocationName
                End If
              End If
              Return ReturnString
            Case Else
              Return ReturnString
          End Select
        ' Intrusion, glass breakage and motion are the only home security events whose parameters
        ' are read as a location.
        Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Home_Security
          'Alarm notifications
          Select Case CType(Notification_Event, ZW_ConstantsEnums.NOTIFICATION_EVENT_HOME_SECURITY)
            Case ZW_ConstantsEnums.NOTIFICATION_EVENT_HOME_SECURITY.Intrusion_DATA, _
                 ZW_ConstantsEnums.NOTIFICATION_EVENT_HOME_SECURITY.Glass_Breakage_DATA, _
                 ZW_ConstantsEnums.NOTIFICATION_EVENT_HOME_SECURITY.Motion_DATA
              LocationName = ZWave_Utils.Convert_ZWave_Name(EVParms)
              If LocationName IsNot Nothing Then
                If Not String.IsNullOrEmpty(LocationName.Trim) Then
                  AdditionalData = " Location " & LocationName
                End If
              End If
              Return ReturnString
            Case Else
              Return ReturnString
          End Select

        ' The volatile organic compound level byte maps 1 to 4 onto "Clean" through "Highly
        ' Polluted", and other values set nothing. Other home health events fall out of both
        ' Selects to the final Return ReturnString.
        Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Home_Health
          'Alarm notifications
          Select Case CType(Notification_Event, ZW_ConstantsEnums.NOTIFICATION_EVENT_HOME_HEALTH)
            Case ZW_ConstantsEnums.NOTIFICATION_EVENT_HOME_HEALTH.Volatile_Organic_Compound_Level_DATA
              Select Case EVParms(0)
                Case 1
                  AdditionalData = " Clean"
                Case 2
                  AdditionalData = " Slightly Polluted"
                Case 3
                  AdditionalData = " Moderately Polluted"
                Case 4
                  AdditionalData = " Highly Polluted"
              End Select
              Return ReturnString
          End Select
        ' Only smoke event 1 adds a location, but every smoke event returns the name here.
        Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Smoke
          If Notification_Event = 1 Then
            LocationName = ZWave_Utils.Convert_ZWave_Name(EVParms)
            If LocationName IsNot Nothing Then
              If Not String.IsNullOrEmpty(LocationName.Trim) Then
                AdditionalData = " Location " & LocationName
              End If
            End If
          End If

          Return ReturnString
        ' For hardware and software failures every parameter byte is listed in decimal, so {5, 16}
        ' gives ", Failure Codes: 5, 16".
        Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.System
          'alarm
          Select Case CType(Notification_Event, ZW_ConstantsEnums.NOTIFICATION_EVENT_SYSTEM)
            Case ZW_ConstantsEnums.NOTIFICATION_EVENT_SYSTEM.Hardware_Failure_DATA, ZW_ConstantsEnums.NOTIFICATION_EVENT_SYSTEM.Software_Failure_DATA
              'Extra parameters MAY be provided.  General variant is summoned using
              '  code 0x00
              If EVParms IsNot Nothing Then
                If EVParms.Length > 0 Then
                  Dim ByteString As String = ""
                  For Each B In EVParms
                    If String.IsNullOrEmpty(ByteString.Trim) Then
                      ByteString = ", Failure Codes: " & B.ToString
                    Else
                      ByteString = ByteString & ", " & B.ToString
                    End If
                  Next
                  AdditionalData = ByteString
                Else
                  AdditionalData = " (No Additional Codes Available)"
                End If
              Else
                AdditionalData = " (No Additional Codes Available)"
              End If
              Return ReturnString
            Case Else
              Return ReturnString
          End Select
        ' Leak-detected and level-dropped events are the only water events whose parameters are
        ' read as a location.
        Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Water
          'alarm
          Select Case CType(Notification_Event, ZW_ConstantsEnums.NOTIFICATION_EVENT_WATER_ALARM)
            Case ZW_ConstantsEnums.NOTIFICATION_EVENT_WATER_ALARM.Water_Leak_Detected_DATA, _
                 ZW_ConstantsEnums.NOTIFICATION_EVENT_WATER_ALARM.Water_Level_Dropped_DATA
              LocationName = ZWave_Utils.Convert_ZWave_Name(EVParms)
              If LocationName IsNot Nothing Then
                If Not String.IsNullOrEmpty(LocationName.Trim) Then
                  AdditionalData = " Location " & LocationName
                End If
              End If
              Return ReturnString
            Case Else
              Return ReturnString
          End Select
        ' For valve operation events the first byte 0 or 1 gives " Closed" or " Open". For current
        ' alarm events 2, 3 or 4 give the threshold texts. Other bytes leave AdditionalData
        ' unchanged.
        Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Water_Valve
          'alarm
          Select Case CType(Notification_Event, ZW_ConstantsEnums.NOTIFICATION_EVENT_WATER_VALVE)
            Case ZW_ConstantsEnums.NOTIFICATION_EVENT_WATER_VALVE.Valve_Operation_DATA, _
                 ZW_ConstantsEnums.NOTIFICATION_EVENT_WATER_VALVE.Master_Valve_Valve_Operation_DATA
              Select Case EVParms(0)
                Case 0
                  AdditionalData = " Closed"
                Case 1
                  AdditionalData = " Open"
              End Select
              Return ReturnString
            Case ZW_ConstantsEnums.NOTIFICATION_EVENT_WATER_VALVE.Valve_Current_Alarm_DATA, _
                 ZW_ConstantsEnums.NOTIFICATION_EVENT_WATER_VALVE.Master_Valve_Current_Alarm_DATA
              Select Case EVParms(0)
                Case 2
                  AdditionalData = " Below low threshold"
                Case 3
                  AdditionalData = " Above high threshold"
                Case 4
                  AdditionalData = " Max"
              End Select
              Return ReturnString
            Case Else
              Return ReturnString
          End Select
        ' The four listed irrigation events show the first byte as an ID, so 2 gives " ID:2";
        ' further bytes are ignored.
        Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Irrigation
          Select Case CType(Notification_Event, ZW_ConstantsEnums.NOTIFICATION_EVENT_IRRIGATION)
            Case ZW_ConstantsEnums.NOTIFICATION_EVENT_IRRIGATION.Last_Use_Schedule_Start_Time_DATA, _
                 ZW_ConstantsEnums.NOTIFICATION_EVENT_IRRIGATION.System_Input_Low_Threshold_DATA, _
                 ZW_ConstantsEnums.NOTIFICATION_EVENT_IRRIGATION.Valve_Low_Flow_DATA, _
                 ZW_ConstantsEnums.NOTIFICATION_EVENT_IRRIGATION.System_Input_High_Threshold_DATA
              'Param bytes:  one byte containing the ID of the Sprinkler Head 
              AdditionalData = " ID:" & EVParms(0).ToString
              Return ReturnString
            Case Else
              Return ReturnString
          End Select

        ' Gas alarm events 1 and 3 read a location; other gas events keep only the name.
        Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Gas_Alarm
          If Notification_Event = 1 Or Notification_Event = 3 Then
            LocationName = ZWave_Utils.Convert_ZWave_Name(EVParms)
            If LocationName IsNot Nothing Then
              If Not String.IsNullOrEmpty(LocationName.Trim) Then
                AdditionalData = " Location " & LocationName
              End If
            End If
          End If

          Return ReturnString
        ' Pest control events 1, 3, 5 and 7 read a location in the same way as the other location
        ' events.
        Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Pest_Control
          If Notification_Event = 1 Or Notification_Event = 3 Or Notification_Event = 5 Or Notification_Event = 7 Then
            LocationName = ZWave_Utils.Convert_ZWave_Name(EVParms)
            If LocationName IsNot Nothing Then
              If Not String.IsNullOrEmpty(LocationName.Trim) Then
                AdditionalData = " Location " & LocationName
              End If
            End If
          End If
          Return ReturnString
        Case Else
          Return ReturnString
      End Select
      ' Reached by branches that finish their inner Select without returning, such as the barrier,
      ' clock, CO and CO2 test-result, and home health cases.
      Return ReturnString
    Catch ex As Exception
      ' An exception in the type-specific parsing, such as reading a parameter index the report
      ' did not include, is logged when gDebugLog is set. Its message then replaces the event name
      ' in the returned string.
      If gDebugLog Then
        LogDebug("Exception in Get Notification Event String: " & ex.Message, Nothing, "")
      End If
      Return "Notification Event Exception: " & ex.Message
    End Try
  End Function
  ''' <summary>
  ''' Only electric, gas and water meters have labels; every other meter type value gives "UNKNOWN".
  ''' </summary>
  Friend Function Get_Meter_Type_String(ByVal MeterType As ZW_ConstantsEnums.METER_REPORT_METER_TYPE) As String
    Select Case MeterType
      Case ZW_ConstantsEnums.METER_REPORT_METER_TYPE.Electric_meter
        Return "Electric"
      Case ZW_ConstantsEnums.METER_REPORT_METER_TYPE.Gas_meter
        Return "Gas"
      Case ZW_ConstantsEnums.METER_REPORT_METER_TYPE.Water_meter
        Return "Water"
      Case Else
        Return "UNKNOWN"
    End Select
  End Function
  ''' <summary>
  ''' The scale byte is compared with the named scales of the given meter type, each cast to Byte.
  ''' For example, Gas_meter with the Gas_meter_cubic_feet scale gives "Cubic Feet". Unmatched
  ''' scales give "Unknown", and meter types outside the three give "Unknown Meter Type".
  ''' </summary>
  Friend Function Get_Meter_Supported_Scale_String(ByVal MeterType As ZW_ConstantsEnums.METER_REPORT_METER_TYPE, ByVal SuppScale As Byte) As String
    Select Case MeterType
      Case ZW_ConstantsEnums.METER_REPORT_METER_TYPE.Electric_meter
        Select Case SuppScale
          Case CType(ZW_ConstantsEnums.SUPPORTED_METER_TYPE_SCALE_NUMBERS.Electric_meter_kVAh, Byte)
            Return "kVA Hours"
          Case CType(ZW_ConstantsEnums.SUPPORTED_METER_TYPE_SCALE_NUMBERS.Electric_meter_kWh, Byte)
            Return "kW Hours"
          Case CType(ZW_ConstantsEnums.SUPPORTED_METER_TYPE_SCALE_NUMBERS.Electric_meter_pulse_count, Byte)
            Return "Pulses"
          Case CType(ZW_ConstantsEnums.SUPPORTED_METER_TYPE_SCALE_NUMBERS.Electric_meter_W, Byte)
            Return "Watts"
          Case CType(ZW_ConstantsEnums.SUPPORTED_METER_TYPE_SCALE_NUMBERS.Electric_meter_Volt, Byte)
            Return "Volts"
          Case CType(ZW_ConstantsEnums.SUPPORTED_METER_TYPE_SCALE_NUMBERS.Electric_meter_Ampere, Byte)
            Return "Amperes"
          Case CType(ZW_ConstantsEnums.SUPPORTED_METER_TYPE_SCALE_NUMBERS.Electric_meter_Power_Factor, Byte)
            Return "Power Factor"
          Case Else
            Return "Unknown"
        End Select
      Case ZW_ConstantsEnums.METER_REPORT_METER_TYPE.Gas_meter
        Select Case SuppScale
          Case CType(ZW_ConstantsEnums.SUPPORTED_METER_TYPE_SCALE_NUMBERS.Gas_meter_pulse_count, Byte)
            Return "Pulses"
          Case CType(ZW_ConstantsEnums.SUPPORTED_METER_TYPE_SCALE_NUMBERS.Gas_meter_cubic_feet, Byte)
            Return "Cubic Feet"
          Case CType(ZW_ConstantsEnums.SUPPORTED_METER_TYPE_SCALE_NUMBERS.Gas_meter_cubic_meters, Byte)
            Return "Cubic Meters"
          Case Else
            Return "Unknown"
        End Select
      Case ZW_ConstantsEnums.METER_REPORT_METER_TYPE.Water_meter
        Select Case SuppScale
          Case CType(ZW_ConstantsEnums.SUPPORTED_METER_TYPE_SCALE_NUMBERS.Water_meter_pulse_count, Byte)
            Return "Pulses"
          Case CType(ZW_ConstantsEnums.SUPPORTED_METER_TYPE_SCALE_NUMBERS.Water_meter_cubic_feet, Byte)
            Return "Cubic Feet"
          Case CType(ZW_ConstantsEnums.SUPPORTED_METER_TYPE_SCALE_NUMBERS.Water_meter_cubic_meters, Byte)
            Return "Cubic Meters"
          Case CType(ZW_ConstantsEnums.SUPPORTED_METER_TYPE_SCALE_NUMBERS.Water_meter_Gallons, Byte)
            Return "Gallons"
          Case Else
            Return "Unknown"
        End Select
      Case Else
        Return "Unknown Meter Type"
    End Select
  End Function
  ''' <summary>
  ''' Builds a label from the enum member name: underscores become spaces, and ProperCase
  ''' capitalises the first letter of each word and lowercases the rest. For example, a member named
  ''' Relative_Humidity becomes "Relative Humidity". A value with no enum member yields its number
  ''' as text.
  ''' </summary>
  Friend Function CleanZWMultiSensorType(ByVal ZWM As ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type) As String
    Dim RV As String
    RV = ZWM.ToString
    RV = RV.Replace("_", " ")
    RV = StrConv(RV, VbStrConv.ProperCase)
    ' ProperCase would turn CO2_Level into "Co2 Level", so this member is given its label
    ' directly.
    If ZWM = ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.CO2_Level Then
      RV = "CO2 Level"
    End If
    Return RV
  End Function
  ''' <summary>
  ''' Returns Nothing for a Nothing device, any manufacturer other than 59, an unhandled What value,
  ''' or any value it cannot derive, so callers must handle Nothing. Product returns the product
  ''' type and ID bytes as ASCII text, and Version returns application version text.
  ''' </summary>
  Friend Function Schlage_Decode(ByRef dv As clsZWaveDevice, What As ZW_ConstantsEnums.Schlage_Decode_Enum) As String
    If dv Is Nothing Then Return Nothing
    If dv.ZWRoot.Manufacturer_ID <> 59 Then Return Nothing
    If What = ZW_ConstantsEnums.Schlage_Decode_Enum.Product Then
      ' When both fields are zero there is no product data, so no text is produced.
      If dv.ZWRoot.Manufacturer_Prod_ID = 0 And dv.ZWRoot.Manufacturer_Prod_Type = 0 Then Return Nothing

      Dim ByteBuf(3) As Byte
      Try
        ' Each field is split into a high and a low byte. For example, a product type of 300 gives
        ' 300 \ 256 = 1 and 300 And &HFF = 44. If a value exceeds 65535, the high byte overflows
        ' CByte and the Catch returns Nothing.
        ByteBuf(0) = CByte(dv.ZWRoot.Manufacturer_Prod_Type \ 256)
        ByteBuf(1) = CByte(dv.ZWRoot.Manufacturer_Prod_Type And &HFF)
        ByteBuf(2) = CByte(dv.ZWRoot.Manufacturer_Prod_ID \ 256)
        ByteBuf(3) = CByte(dv.ZWRoot.Manufacturer_Prod_ID And &HFF)

        'we have the high byte, low byte for type and ID
        ' The four bytes, type high and low then ID high and low, are read as ASCII text. Any
        ' byte above 127 comes out as "?".
        Return System.Text.Encoding.ASCII.GetString(ByteBuf)
      Catch ex As Exception
        Return Nothing
      End Try
    ElseIf What = ZW_ConstantsEnums.Schlage_Decode_Enum.Version Then
      ' A non-zero _App value is returned directly through its ToString.
      If dv.ZWRoot.Node_Version_Info._App > 0 Then
        'for some locks the Manufacturer info fields are holding version in hex
        Return dv.ZWRoot.Node_Version_Info._App.ToString
      Else
        ' Without an _App value the version is parsed out of ToVersionString instead, and a zero
        ' _ZWave field ends the method with Nothing before any parsing.
        If dv.ZWRoot.Node_Version_Info._ZWave = 0 Then Return Nothing
        Try
          Dim ByteString As String = ""

          ByteString = dv.ZWRoot.Node_Version_Info.ToVersionString

          ' After "Lib: " is removed, the text must split on " App: " into exactly two parts, and
          ' the App part must split on "." into exactly two parts; otherwise Nothing is returned.
          ' A non-numeric first part, or a number over 255 that overflows Convert.ToByte, throws
          ' and is turned into Nothing by the Catch.
          ByteString = Replace(ByteString, "Lib: ", "")
          Dim TS() As String = Split(ByteString, " App: ")
          If TS Is Nothing Then Return Nothing
          If TS.Length <> 2 Then Return Nothing
          Dim FromToString As String = ""
          FromToString = TS(1)
          TS = Split(FromToString, ".")
          If TS Is Nothing Then Return Nothing
          If TS.Length <> 2 Then Return Nothing
          ' The first App number is split into nibbles and printed as high nibble, dot, low
          ' nibble. For example, "App: 35.0" gives 35 = &H23, so the high nibble is 2, the low
          ' nibble is 3, and the result is "2.3".
          Dim LowByte As Byte = Convert.ToByte(Convert.ToInt32(TS(0).Trim))
          Dim Minor As Byte = CByte(LowByte And &HF0)
          Minor = Minor >> 4
          Dim Major As Byte = CByte(LowByte And &HF)
          ByteString = Minor.ToString & "." & Major.ToString

          Return ByteString

        Catch ex As Exception
          Return Nothing
        End Try
      End If
    Else

      Return Nothing
    End If
  End Function

End Class

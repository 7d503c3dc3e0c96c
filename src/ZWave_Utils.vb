#Region "Imports"
#End Region

Module ZWave_Utils

    ''' <summary>
    ''' ZDK version table keyed by the ZDK column text. Translate_ZW_Lib_Num builds it on first use.
    ''' </summary>
    Private ZWVers As SortedList
    ''' <summary>
    ''' Simple AV commands keyed by command number, filled by Process_SimpleAVCommands.
    ''' </summary>
    Friend SimpleAVCommands As Concurrent.ConcurrentDictionary(Of Integer, clsSimpleAVCommandRec)


    ''' <summary>
    ''' Put some text to show the Profile Info
    ''' </summary>
    ''' <param name="Profile_MS"></param>
    ''' <param name="Profile_LS"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function AGI_Profile(
        ByVal Profile_MS As ZW_ConstantsEnums.ZW_ASSOCIATION_GRP_INFO_PROFILE_MS,
        ByVal Profile_LS As ZW_ConstantsEnums.ZW_ASSOCIATION_GRP_INFO_PROFILE_LS
    ) As String
        'Based on AGI_PROFILE_MS(), AGI_PROFILE_LS() in lib.rpc.c
        Dim s As String = ""    'e.g. Control:
        Dim D As String = ""    'e.g. Sensor Lifeline

        Select Case Profile_MS
            Case ZW_ConstantsEnums.ZW_ASSOCIATION_GRP_INFO_PROFILE_MS.AGI_PROFILE_GENERAL
                s = "General:"
            Case ZW_ConstantsEnums.ZW_ASSOCIATION_GRP_INFO_PROFILE_MS.AGI_PROFILE_CONTROL
                s = "Control:"
            Case ZW_ConstantsEnums.ZW_ASSOCIATION_GRP_INFO_PROFILE_MS.AGI_PROFILE_SENSOR
                s = "Sensor:"
            Case ZW_ConstantsEnums.ZW_ASSOCIATION_GRP_INFO_PROFILE_MS.AGI_PROFILE_NOTIFICATION
                s = "Notification:"
            Case Else
                s = "(Unknown Error):"
        End Select

        ' The first 14 characters of the member name pick the family. Shorter text is padded, so
        ' it falls to the unknown branch.
        Select Case Profile_LS.ToString.ToUpper.PadRight(14).Substring(0, 14)
            Case "PROFILE_GENERA"
                ' Other general members leave D empty, which gives just General:.
                Select Case Profile_LS
                    Case ZW_ConstantsEnums.ZW_ASSOCIATION_GRP_INFO_PROFILE_LS.PROFILE_GENERAL_NA
                        D = "Not Specific"
                    Case ZW_ConstantsEnums.ZW_ASSOCIATION_GRP_INFO_PROFILE_LS.PROFILE_GENERAL_LIFELINE
                        D = "Lifeline"
                End Select
            Case "PROFILE_CONTRO"
                ' The whole enum value is shown with at least two digits, so 7 shows as Control
                ' Key 07.
                D = "Control Key " & Convert.ToInt16(Profile_LS).ToString("00")
            Case "PROFILE_SENSOR"
                D = Profile_LS.ToString.Replace("PROFILE_SENSOR_", "").Replace("_", " ")
            Case "PROFILE_NOTIFI"
                D = Profile_LS.ToString.Replace("PROFILE_NOTIFICATION_", "").Replace("_", " ")
            Case Else
                D = "(Unknown!=" & Profile_LS.ToString & ")"
        End Select

        ' The two parts are joined without a space, for example Control:Control Key 07.
        Return s & D

    End Function


    ''' <summary>
    ''' Get Z-Wave+ Role Type friendly name
    ''' </summary>
    ''' <param name="Role">Role ID</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function ZWPlus_Role_Friendly(Role As Byte) As String
        Select Case Role
            Case &H0 : Return "Central Static Controller"
            Case &H3 : Return "Portable Reporting Controller"
            Case &H2 : Return "Portable Controller"
            Case &H1 : Return "Sub-Static Controller"
            Case &H5 : Return "Always On Slave"
            Case Else : Return "(Unknown)"
        End Select
    End Function

    ''' <summary>
    ''' Get Z-Wave+ Node Type friendly name
    ''' </summary>
    ''' <param name="Node">Node Type ID</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function ZWPlus_Node_Friendly(Node As Byte) As String
        Select Case Node
            Case &H1 : Return "ZWP for IP Gateway"
            Case 0 : Return "ZWP Node"
        End Select
        Return "(Unknown)"
    End Function

    Friend Function LibraryFriendly(Libr As Zensys.ZWave.Enums.Libraries) As String
        Select Case Libr
            Case Zensys.ZWave.Enums.Libraries.None : Return "(Unknown)"
            Case Zensys.ZWave.Enums.Libraries.StaticController : Return "Static Controller"
            Case Zensys.ZWave.Enums.Libraries.PortableController : Return "Portable Controller"
            Case Zensys.ZWave.Enums.Libraries.EnhancedRoutingSlave : Return "Enhanced Routing Slave"
            Case Zensys.ZWave.Enums.Libraries.Slave : Return "Slave"
            Case Zensys.ZWave.Enums.Libraries.Installer : Return "Installer"
            Case Zensys.ZWave.Enums.Libraries.RoutingSlave : Return "Routing Slave"
            Case Zensys.ZWave.Enums.Libraries.Bridge : Return "Bridge Controller"
            Case Else
                Return "(Invalid)"
        End Select
    End Function

    ''' <summary>
    ''' Order matters here. The first-contact guess runs before the stored IgnorantNonListener flag,
    ''' and the API listening check comes last.
    ''' </summary>
    Friend Function IsListener(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False   'Make sure the object is ready
        ' Manufacturer ID -1 with product type and product ID both 0 is taken as not yet
        ' interviewed.
        If zd.ZWROOT.Manufacturer_ID = -1 And zd.ZWROOT.Manufacturer_Prod_Type = 0 And zd.ZWROOT.Manufacturer_Prod_ID = 0 Then
            ' VB And evaluates all four CheckClass calls, and all four classes must be present.
            If zd.ZWROOT.CheckClass(Zensys.ZWave.CommandClasses.Types.Association) _
                And zd.ZWROOT.CheckClass(Zensys.ZWave.CommandClasses.Types.Mark) _
                And zd.ZWROOT.CheckClass(Zensys.ZWave.CommandClasses.Types.Basic) _
                And zd.ZWROOT.CheckClass(Zensys.ZWave.CommandClasses.Types.SwitchMultilevel) Then
                Return True     'If these 4 classes exist then we probably don't yet have Manf data and it's probably a listener
            End If
        End If

        If zd.ZWROOT.IgnorantNonListener Then Return False  'If we've already checked for a listener assume the current state is right
        ' The ?. operator skips this check when the API is missing. The explicit Nothing check
        ' follows.
        If zd.API(Nothing)?.LocalRoot(zd.Node_ID) IsNot Nothing Then
            If Not zd.API(Nothing).LocalRoot(zd.Node_ID).Exists Then Return False 'Mark as DEAD
        End If
        If zd.API(Nothing) Is Nothing Then Return False  'We can't check so default to false

        If Not zd.API(Nothing).IsListening(zd.Node_ID) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Matches raw numbers, not enum members, so it depends on the enum keeping this numbering.
    ''' </summary>
    Friend Function LibraryName(LibIn As Zensys.ZWave.Enums.Libraries) As String
        Select Case LibIn
            Case 7 : Return "Bridge Controller"
            Case 2 : Return "Portable Controller"
            Case 1 : Return "Static Controller"
            Case 5 : Return "Installer"
            Case 0 : Return "None"
            Case 3 : Return "Enhanced Slave"
            Case 4 : Return "Slave"
            Case 6 : Return "Routing Slave"
            Case Else : Return "Unknown Library"
        End Select
    End Function

    ''' <summary>
    ''' Each named value is a single flag bit. Combined flags such as 9 fall to Unknown Capability.
    ''' </summary>
    Friend Function CapName(CapIn As Zensys.ZWave.Enums.ControllerCapabilities) As String
        Select Case CapIn
            Case 8 : Return "Real Primary"
            Case 1 : Return "Secondary"
            Case 16 : Return "Is SUC"
            Case 4 : Return "Node ID Server Present"
            Case 2 : Return "On Another Network"
            Case 3 : Return "Unknown Capability"
            Case Else : Return "Unknown Capability"
        End Select
    End Function

    Friend Function RoleName(RoleIn As Zensys.ZWave.Enums.ControllerRoles) As String
        Select Case RoleIn
            Case Zensys.ZWave.Enums.ControllerRoles.Inclusion : Return "Inclusion"
            Case Zensys.ZWave.Enums.ControllerRoles.IsNodeIDServer : Return "Node ID Server"
            Case Zensys.ZWave.Enums.ControllerRoles.None : Return "None"
            Case Zensys.ZWave.Enums.ControllerRoles.OtherNetwork : Return "Other Network"
            Case Zensys.ZWave.Enums.ControllerRoles.RealPrimary : Return "Real Primary"
            Case Zensys.ZWave.Enums.ControllerRoles.Secondary : Return "Secondary"
            Case Zensys.ZWave.Enums.ControllerRoles.SIS : Return "SIS"
            Case Zensys.ZWave.Enums.ControllerRoles.SUC : Return "SUC"
            Case Else : Return "(Unknown)"
        End Select
    End Function

    ''' <summary>
    ''' Get the Z-Wave Basic Device Type Name or return the numeric value (as string) if not friendly
    ''' </summary>
    ''' <param name="bteIN">Z-Wave Type numeric id</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function BasicTypeName(ByVal bteIN As Byte) As String
        Try
            ' Undefined values return their decimal text, so 200 gives "200". Defined names lose
            ' the BASIC_TYPE_ prefix, and underscores become spaces.
            Dim bt As Zensys.ZWave.BasicDevices.Types = CType(bteIN, Zensys.ZWave.BasicDevices.Types)
            If Not System.Enum.IsDefined(GetType(Zensys.ZWave.BasicDevices.Types), bt) Then
                Return bteIN.ToString
            Else
                Return bt.ToString.Replace("BASIC_TYPE_", "").Replace("_", " ")
            End If
        Catch ex As Exception
            Return bteIN.ToString
        End Try
    End Function

    ''' <summary>
    ''' Get the Z-Wave Generic Device Type Name or return the numeric value (as string) if not friendly
    ''' </summary>
    ''' <param name="bteIN">Z-Wave Type numeric id</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function GenericTypeName(ByVal bteIN As Byte) As String
        Try
            ' Same rule as BasicTypeName, but with the GENERIC_TYPE_ prefix.
            Dim gt As Zensys.ZWave.GenericDevices.Types = CType(bteIN, Zensys.ZWave.GenericDevices.Types)
            If Not System.Enum.IsDefined(GetType(Zensys.ZWave.GenericDevices.Types), gt) Then
                Return bteIN.ToString
            Else
                Return gt.ToString.Replace("GENERIC_TYPE_", "").Replace("_", " ")
            End If
        Catch ex As Exception
            Return bteIN.ToString
        End Try
    End Function

    ''' <summary>
    ''' Get the Z-Wave Specific Device Type Name or return the numeric value (as string) if not friendly
    ''' For example, get specific type for a given Generic Type Name
    ''' </summary>
    ''' <param name="GT">Z-Wave Generic Type id</param>
    ''' <param name="ST">Z-Wave Specific Type id</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function SpecificTypeName(ByVal GT As Byte, ByVal ST As Byte) As String

        Dim gd As Zensys.ZWave.GenericDevices.GenericDevice = Nothing
        Try
            ' Specific type keys are searched only within the given generic type's list. An
            ' unknown generic type or key returns ST as decimal text.
            gd = Zensys.ZWave.GenericDevices.FindByKey(GT)
            If gd Is Nothing Then Return ST.ToString
            Dim Ar As Zensys.ZWave.GenericDevices.SpecificDevice() = gd.SpecificDevices.ToArray
            If Ar Is Nothing Then Return ST.ToString
            If Ar.Length < 1 Then Return ST.ToString
            For Each tt As Zensys.ZWave.GenericDevices.SpecificDevice In Ar
                If tt.Key = ST Then
                    Return tt.Name.Replace("SPECIFIC_TYPE_", "").Replace("_", " ")
                End If
            Next
            Return ST.ToString

        Catch ex As Exception
            Return ST.ToString
        End Try
    End Function

#Region "Firmware Update Text"
    ''' <summary>
    ''' Convert Firmware Update Meta Data Command Class Status to message
    ''' </summary>
    ''' <param name="Status"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function Firmware_Update_Status_Text(Status As ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS) As String
        Select Case Status
            Case ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS.BAD_ERROR : Return "Error Occurred"
            Case ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS.Invalid_combination : Return "MFG ID and Firmware ID combination invalid"
            Case ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS.Requires_authentication : Return "Requires Device Physical Authentication, press button on unit"
            Case ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS.Valid_combination : Return "MFG and Firmware IDs Valid, Update will Start"
            ' Uninitialized maps to an empty string so nothing is shown. Unlisted values show
            ' Unknown.
            Case ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS.Uninitialized : Return ""
        End Select
        Return "Unknown"
    End Function

    ''' <summary>
    ''' Get Firmware Update completed status
    ''' </summary>
    ''' <param name="Status">Status</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function Firmware_Update_Completion_Status_Text(Status As ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_STATUS_REPORT_STATUS) As String
        Select Case Status
            Case ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_STATUS_REPORT_STATUS.Unable_to_receive_checksum_error, ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_STATUS_REPORT_STATUS.Unable_to_receive : Return "Device reports unable to receive, aborting"
            Case ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_STATUS_REPORT_STATUS.Uninitialized : Return ""
            Case ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_STATUS_REPORT_STATUS.Image_stored_ok_device_restarting, ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_STATUS_REPORT_STATUS.DoneUpdatingVersion : Return "Finished"
            Case ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_STATUS_REPORT_STATUS.Image_stored_ok_restart_required : Return "Finished, device needs a manual restart"
            ' Unlisted completion statuses give an empty string, unlike the request status text
            ' above.
            Case Else : Return ""
        End Select
    End Function

    Friend Function Get_Optimize_WaitTime(ByVal NodeCount As Integer, ByVal BeamingCount As Integer) As TimeSpan
        Try
            ' No nodes still gets 20 seconds. More than 230 nodes gets a fixed 11 minutes 45
            ' seconds.
            If NodeCount = 0 Then Return New TimeSpan(0, 0, 20)
            If NodeCount > 230 Then Return New TimeSpan(0, 11, 45)  'Very high
            'Assume 1 second per node optimize processing
            'Assume 1.4 seconds to traverse our network
            'So if network optimize process most likely takes about 3.4 seconds per node.
            Dim D As Double = NodeCount * 3.4
            'Add 2 more seconds per additional beaming node
            D += (2 * BeamingCount)
            ' Example: 20 nodes and 3 beaming nodes give 68 + 6 = 74 seconds. One node and no
            ' beaming nodes give 3.4, rounded to 3, then raised to the 10-second floor.
            Dim i As Integer = Convert.ToInt32(Math.Round(D, 0))
            If i < 10 Then i = 10
            Return New TimeSpan(0, 0, i)

        Catch ex As Exception
            LogError("Exception calculating Optimize time: " & ex.Message, Nothing, "")
        End Try
        ' Reached only after an exception, such as a result too large for Int32.
        Return New TimeSpan(0, 2, 0)
    End Function

#End Region

    ''' <summary>
    ''' Format of NodeList1/2..4
    ''' </summary>
    ''' <param name="NodeList"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function Convert_NodeList_String_to_Byte_List(NodeList As String) As List(Of Byte)
        ' Input is comma-separated decimal node IDs, so " 2, 5,7" gives {2, 5, 7}. Blank items are
        ' skipped.
        Dim toRet As New List(Of Byte)
        If NodeList Is Nothing Then Return toRet
        If String.IsNullOrEmpty(NodeList.Trim) Then Return toRet
        Dim Ar As String() = Nothing
        Try
            Ar = NodeList.Split(","c)
        Catch
            Ar = Nothing
        End Try
        Try
            If Ar Is Nothing Then Return toRet
            If Ar.Length < 1 Then Return toRet

            For Each st As String In Ar
                If st Is Nothing Then Continue For
                If String.IsNullOrEmpty(st.Trim) Then Continue For
                ' An item that is not a byte throws. The outer Catch keeps the IDs parsed so far
                ' and drops the rest, so "2,abc,7" gives {2}.
                toRet.Add(Convert.ToByte(st.Trim))
            Next

        Catch ex As Exception
        End Try
        Return toRet
    End Function 'Convert_NodeList_String_to_Byte_List

    ''' <summary>
    ''' Convert Node Name from Z-Wave packet to text
    ''' </summary>
    ''' <param name="rbyte">Value bytes</param>
    ''' <returns>A String holding the name value</returns>
    ''' <remarks></remarks>
    Friend Function Convert_ZWave_Name(ByVal rbyte() As Byte) As String
        Dim txt As String = ""
        Try
            Dim l As Integer = rbyte.Length
            ' Byte 2 holds the character presentation in its low three bits, and the name starts
            ' at byte 3. A zero at byte 3 means no name.
            If l < 4 Then Return ""
            If rbyte(3) = 0 Then Return "" '  No device name. 

            Dim Encoding As ZW_ConstantsEnums.ZW_Char_Presentation = CType(rbyte(2) And 7, ZW_ConstantsEnums.ZW_Char_Presentation)
            Dim Hb() As Byte
            ' ReDim takes the upper bound, so Hb holds all Length-3 name bytes.
            ReDim Hb(rbyte.Length - 4)

            Array.Copy(rbyte, 3, Hb, 0, rbyte.Length - 3)

            Select Case Encoding
                Case ZW_ConstantsEnums.ZW_Char_Presentation.ExtASCII
                    ' Byte oriented ... not sure which presentation
                    txt = ""
                    For t As Integer = 0 To Hb.Length - 1
                        ' Chr converts each byte through the current code page.
                        txt = txt & Chr(Hb(t))
                    Next
                Case ZW_ConstantsEnums.ZW_Char_Presentation.UTF16
                    ' Encoding.Unicode reads two bytes per character, low byte first.
                    txt = System.Text.Encoding.Unicode.GetString(Hb)
                Case Else
                    ' ASCII decoding turns bytes above 127 into question marks.
                    txt = System.Text.Encoding.ASCII.GetString(Hb)
            End Select

            ' Null characters are removed after decoding, wherever they fall in the name.
            txt = txt.Replace(ControlChars.NullChar, "")
            Return txt

        Catch ex As Exception
        End Try
        Return txt
    End Function

    ''' <summary>
    ''' Set or Get Supported Devices for USB/RS232 Based Association
    ''' Has filters/limitations for RS232 controllers
    ''' </summary>
    ''' <param name="zd"></param>
    ''' <returns>True if the device is supported as a Destination device</returns>
    ''' <remarks></remarks>
    Friend Function DeviceCanBeAssociateDestination(ByVal zd As clsZWaveDevice) As Boolean
        ' Only listening devices qualify as destinations.
        If zd Is Nothing Then Return False
        If zd.API(Nothing) Is Nothing Then Return False
        If Not zd.API(Nothing).gZWave.IsListener(zd) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Checks device class or parent class for Source type devices
    ''' </summary>
    ''' <param name="zd"></param>
    ''' <returns>True if the device can be set as an Association Source</returns>
    ''' <remarks></remarks>
    Friend Function DeviceCanBeAssociateSource(ByVal zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False

        If zd.ZWData Is Nothing Then Return False   'Make sure the object is ready
        If zd.ZWRoot Is Nothing Then Return False
        ' A parent is judged by its own classes. A child is judged only by its parent's classes,
        ' and its own are never checked.
        If zd.PARENT Then
            If zd.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.Association) Then Return True     'Devices with Association class can be sources
            If zd.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.MultiChannelAssociation) Then Return True      'Devices with Multi Channel Association class can be sources
            Return False
        End If

        'We have a child - Get Parent
        Dim Parent As clsZWaveDevice = Nothing
        ' An exception from GetParent is treated as no parent.
        Try : Parent = zd.GetParent : Catch : Parent = Nothing : End Try
        If Parent Is Nothing Then Return False
        If Parent.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.Association) Then Return True     'Devices with Association class can be sources
        If Parent.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.MultiChannelAssociation) Then Return True      'Devices with Multi Channel Association class can be sources
        Return False
    End Function

    ''' <summary>
    ''' Meter Report Get formatted Scale String - as defined in Z-Wave.Channel values_id.scale 
    ''' here merely for convenience
    ''' </summary>
    ''' <param name="MeterType">Meter Type = Units</param>
    ''' <param name="ReportScale">Scale Value of current scale that converts to the current units</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function Get_Meter_Report_Scale_String(ByVal MeterType As ZW_ConstantsEnums.METER_REPORT_METER_TYPE, ByVal ReportScale As Byte) As String

        ' The same scale number means different units per meter type: 1 is kVA Hours for electric
        ' but Cubic Feet for gas and water. Meter types not listed give Unknown Meter Type.
        Select Case MeterType
            Case ZW_ConstantsEnums.METER_REPORT_METER_TYPE.Electric_meter
                Select Case ReportScale
                    Case 1 : Return "kVA Hours"
                    Case 0 : Return "kW Hours"
                    Case 3 : Return "Pulses"
                    Case 2 : Return "Watts"
                    Case 4 : Return "Volts"
                    Case 5 : Return "Amperes"
                    Case 6 : Return "Power Factor"
                    Case Else : Return "Unknown"
                End Select
            Case ZW_ConstantsEnums.METER_REPORT_METER_TYPE.Gas_meter
                Select Case ReportScale
                    Case 3 : Return "Pulses"
                    Case 1 : Return "Cubic Feet"
                    Case 0 : Return "Cubic Meters"
                    Case Else : Return "Unknown"
                End Select
            Case ZW_ConstantsEnums.METER_REPORT_METER_TYPE.Water_meter
                Select Case ReportScale
                    Case 3 : Return "Pulses"
                    Case 1 : Return "Cubic Feet"
                    Case 0 : Return "Cubic Meters"
                    Case 2 : Return "Gallons"
                    Case Else : Return "Unknown"
                End Select
        End Select
        Return "Unknown Meter Type"
    End Function

    Friend Function DOOR_LOCK_LOGGING_EVENT_Name(ByVal EventType As ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT) As String
        Select Case EventType
            Case ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT.Configuration_Changed : Return "Configuration Changed"
            Case ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT.Illegal_Access_Code_Keypad_Entered : Return "Illegal Code Entered at Keypad"
            Case ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT.Illegal_Access_Code_ZWave : Return "Illegal Code Used by Z-Wave Command"
            Case ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT.LOCK_Auto : Return "Auto Locked"
            ' Two event codes share each manual lock text, and likewise each manual unlock text.
            Case ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT.LOCK_Key_or_Latch_Manual_8, ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT.LOCK_Key_or_Latch_Manual_19 : Return "Locked Manually"
            Case ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT.LOCK_Keypad_Access_Code_Unscheduled : Return "Locked using Out of Schedule Keypad Code"
            Case ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT.LOCK_Keypad_Access_Verified : Return "Locked using Keypad Code"
            Case ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT.LOCK_Keypad_Lock_Button : Return "Locked using Keypad Lock Button"
            Case ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT.Lock_Reset : Return "Lock RESET"
            Case ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT.Lock_Secured : Return "Locked"
            Case ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT.Lock_Unsecured : Return "Unlocked"
            Case ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT.LOCK_ZWave_Access_Code_Unscheduled : Return "Locked using Out of Schedule Z-Wave Code"
            Case ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT.LOCK_ZWave_Access_Verified : Return "Locked using Z-Wave Code"
            Case ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT.LOCK_ZWave_No_Code : Return "Locked using Z-Wave"
            Case ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT.Low_Battery_30 : Return "Low Battery"
            Case ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT.New_Battery_Installed : Return "New Battery Installed"
            Case ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT.UNLOCK_Auto : Return "Auto Unlocked"
            Case ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT.UNLOCK_Key_or_Latch_Manual_9, ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT.UNLOCK_Key_or_Latch_Manual_20 : Return "Unlocked Manually"
            Case ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT.UNLOCK_Keypad_Access_Code_Unscheduled : Return "Unlocked using Out of Schedule Keypad Code"
            Case ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT.UNLOCK_Keypad_Access_Verified : Return "Unlocked using Keypad Code"
            Case ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT.UNLOCK_Keypad_Unlock_Button : Return "Unlocked using Keypad Unlock Button"
            Case ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT.UNLOCK_ZWave_Access_Code_Unscheduled : Return "Unlocked using Out of Schedule Z-Wave Code"
            Case ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT.UNLOCK_ZWave_Access_Verified : Return "Unlocked using Z-Wave Code"
            Case ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT.UNLOCK_ZWave_No_Code : Return "Unlocked using Z-Wave"
            Case ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT.User_Code_Added : Return "User Code Added"
            Case ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT.User_Code_All_Deleted : Return "ALL USER CODES DELETED"
            Case ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT.User_Code_Changed : Return "User Code Changed"
            Case ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT.User_Code_Deleted : Return "User Code Deleted"
            Case ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT.User_Code_Master_Changed : Return "Master User Code Changed"
            ' ToString shows the number for values with no enum member.
            Case Else : Return "Unknown=" & EventType.ToString
        End Select
    End Function

    ''' <summary>
    ''' Convert Zensys Library Type to a friendly type
    ''' </summary>
    ''' <param name="LT"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function Convert_ZW_Library_to_Friendly(LT As Zensys.ZWave.Enums.Libraries) As String
        Select Case LT
            Case Zensys.ZWave.Enums.Libraries.None : Return "(No Library)"
            Case Zensys.ZWave.Enums.Libraries.StaticController : Return "Static Controller"
            Case Zensys.ZWave.Enums.Libraries.PortableController : Return "Portable Controller"
            Case Zensys.ZWave.Enums.Libraries.EnhancedRoutingSlave : Return "Enhanced Routing Slave"
            Case Zensys.ZWave.Enums.Libraries.Slave : Return "Slave"
            Case Zensys.ZWave.Enums.Libraries.Installer : Return "Installer Controller"
            Case Zensys.ZWave.Enums.Libraries.RoutingSlave : Return "Routing Slave"
            Case Zensys.ZWave.Enums.Libraries.Bridge : Return "Bridge Controller"
            ' Hex adds no leading zero, so 10 shows as (Unknown 0xA).
            Case Else : Return "(Unknown 0x" & Hex(Convert.ToByte(LT)) & ")"
        End Select
    End Function

    ''' <summary>
    ''' Convert device association end to AssnNodeEnd structure
    ''' </summary>
    ''' <param name="zd"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function GetDestANE(ByRef zd As clsZWaveDevice) As Class_NoObfuscation.AssNodeEnd
        Dim DestANE As Class_NoObfuscation.AssNodeEnd
        ' A Nothing device returns a zeroed structure with node 0. An instance of 0 leaves
        ' Endpoint at 0.
        If zd Is Nothing Then Return DestANE
        DestANE.Node = zd.Node_ID
        If zd.ZWData Is Nothing Then Return DestANE
        If zd.ZWData.CommandClass_Instance > 0 Then DestANE.Endpoint = CByte(zd.ZWData.CommandClass_Instance)
        Return DestANE
    End Function

    ''' <summary>
    ''' Rewrites the report bytes in place, so the caller's array is changed. Only a Sensor
    ''' Multilevel Report whose sensor type byte is 3 is touched.
    ''' </summary>
    Friend Sub Fix_Bad_3_dot_5_HSM100(ByRef bte() As Byte)
        If bte Is Nothing Then Return
        If bte.Length < 4 Then Return
        ' A five-byte reply that reads ERROR is passed through untouched.
        If bte.Length = 5 And System.Text.Encoding.ASCII.GetString(bte) = "ERROR" Then Return

        If Not bte(0) = &H31 Then Return    'COMMAND_CLASS_SENSOR_MULTILEVEL_V2  (0x31)
        If Not bte(1) = &H5 Then Return  'SENSOR_MULTILEVEL_REPORT
        If Not bte(2) = &H3 Then Return  'Water Valve Temperature - not Air Valve Pressure
        ' Mask 249 is binary 11111001. When the low three bits of byte 3 exceed 1, bits 1 and 2
        ' are cleared and all other bits are kept. Example: &H0B becomes &H09, and &H22 becomes
        ' &H20.
        If (bte(3) And 7) > 1 Then bte(3) = (bte(3) And 249) ' Assume any cPSI is Celsius = bIT 0
    End Sub

    ''' <summary>
    ''' Handle a Sensor Multilevel Report for Sensor Multilevel v2 or v5
    ''' </summary>
    ''' <param name="DataIn"></param>
    ''' <param name="Value"></param>
    ''' <param name="Scale"></param>
    ''' <param name="ScaleText"></param>
    ''' <returns>True if data and Z-Wave data was reported in an understandable format.</returns>
    ''' <remarks></remarks>
    Friend Function Handle_Sensor_Multilevel_Report(ByVal DataIn() As Byte, ByRef Value As Double, ByRef Scale As Byte, ByRef ScaleText As String, ByRef SensorType As ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type) As Boolean
        ' Expected layout: byte 0 = &H31, byte 1 = &H05, byte 2 = sensor type, byte 3 = the
        ' precision/scale/size byte decoded by ZWSensor_PrecisionScaleSize, byte 4 onward = the
        ' value. Anything shorter than five bytes, or with another header, returns False with the
        ' ByRef arguments unchanged.
        If DataIn Is Nothing Then Return False
        If DataIn.Length < 5 Then Return False
        If Not DataIn(0) = &H31 Then Return False   'COMMAND_CLASS_SENSOR_MULTILEVEL_V2
        If Not DataIn(1) = &H5 Then Return False    'SENSOR_MULTILEVEL_REPORT
        ' Outputs are reset only after the header checks pass. On any later False they hold these
        ' defaults or partly decoded values.
        Value = 0
        Scale = 1
        SensorType = CType(&H63, ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type)
        ScaleText = ""
        Try
            SensorType = DataIn(2)
            Dim p As New ZWSensor_PrecisionScaleSize
            p.Decode = DataIn(3)
            Scale = p.Scale

            ' A scale number not listed for the sensor type leaves ScaleText empty. Value is still
            ' decoded.
            Select Case SensorType
                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Air_Temperature,
                    ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Dew_Point,
                    ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Water_Temperature,
                    ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Soil_Temperature,
                    ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Target_Temperature
                    If Scale = 0 Then
                        ScaleText = "C"
                    ElseIf Scale = 1 Then
                        ScaleText = "F"
                    End If
                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.General_Purpose       '(Not Used)
                    If Scale = 0 Then
                        ScaleText = "%"
                    ElseIf Scale = 1 Then
                        ScaleText = ""
                    End If
                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Luminance             '(Not Used)
                    If Scale = 0 Then
                        ScaleText = "%"
                    ElseIf Scale = 1 Then
                        ScaleText = "Lux"
                    End If
                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Power                 '(Not Used)
                    If Scale = 0 Then
                        ScaleText = "W"
                    ElseIf Scale = 1 Then
                        ScaleText = "BTU/h"
                    End If
                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Relative_Humidity,
                    ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Soil_Humidity,
                    ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Smoke_Density
                    If Scale = 0 Then
                        ScaleText = "%"
                    End If
                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Velocity
                    If Scale = 0 Then
                        ScaleText = "m/s"
                    ElseIf Scale = 1 Then
                        ScaleText = "mph"
                    End If
                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Direction
                    If Scale = 0 Then
                        ScaleText = "degrees"
                    End If
                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Atmospheric_Pressure,
                    ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Barometric_Pressure    '(Not Used)
                    If Scale = 0 Then
                        ScaleText = "kPa"
                    ElseIf Scale = 1 Then
                        ScaleText = "in HG"
                    End If
                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Solar_Radiation       '(Not Used)
                    If Scale = 0 Then
                        ScaleText = "W/m^2"
                    End If
                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Rain_Rate             '(Not Used)
                    If Scale = 0 Then
                        ScaleText = "mm/h"
                    ElseIf Scale = 1 Then
                        ScaleText = "in/h"
                    End If
                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Tide_Level            '(Not Used)
                    If Scale = 0 Then
                        ScaleText = "m"
                    ElseIf Scale = 1 Then
                        ScaleText = "ft"
                    End If
                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Weight
                    If Scale = 0 Then
                        ScaleText = "kg"
                    ElseIf Scale = 1 Then
                        ScaleText = "lbs"
                    End If
                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Voltage
                    If Scale = 0 Then
                        ScaleText = "V"
                    ElseIf Scale = 1 Then
                        ScaleText = "mV"
                    End If
                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Current
                    If Scale = 0 Then
                        ScaleText = "A"
                    ElseIf Scale = 1 Then
                        ScaleText = "mA"
                    End If
                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.CO2_Level
                    If Scale = 0 Then
                        ScaleText = "ppm"
                    End If
                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Air_Flow
                    If Scale = 0 Then
                        ScaleText = "m^3/h"
                    ElseIf Scale = 1 Then
                        ScaleText = "cfm"
                    End If
                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Tank_Capacity
                    If Scale = 0 Then
                        ScaleText = "l"
                    ElseIf Scale = 1 Then
                        ScaleText = "cbm"
                    ElseIf Scale = 2 Then
                        ScaleText = "gal"
                    End If
                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Distance
                    If Scale = 0 Then
                        ScaleText = "m"
                    ElseIf Scale = 1 Then
                        ScaleText = "cm"
                    ElseIf Scale = 2 Then
                        ScaleText = "ft"
                    End If
                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Rotation
                    If Scale = 0 Then
                        ScaleText = "rpm"
                    ElseIf Scale = 1 Then
                        ScaleText = "Hz"
                    End If
                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Seismic_Intensity
                    If Scale = 0 Then
                        ScaleText = "Mercalli"
                    ElseIf Scale = 1 Then
                        ScaleText = "Euro Macs"
                    ElseIf Scale = 2 Then
                        ScaleText = "Liedu"
                    ElseIf Scale = 3 Then
                        ScaleText = "Shindo"
                    End If
                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Seismic_Magnitude
                    If Scale = 0 Then
                        ScaleText = "Local"
                    ElseIf Scale = 1 Then
                        ScaleText = "Moment"
                    ElseIf Scale = 2 Then
                        ScaleText = "Surface Wave"
                    ElseIf Scale = 3 Then
                        ScaleText = "Body Wave"
                    End If
                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Ultraviolet
                    If Scale = 0 Then
                        ScaleText = "UV Index"
                    End If
                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Electrical_Resistivity
                    If Scale = 0 Then
                        ScaleText = "Ω/m"
                    End If
                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Electrical_Conductivity
                    If Scale = 0 Then
                        ScaleText = "Siemens/m"
                    End If
                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Loudness
                    If Scale = 0 Then
                        ScaleText = "dB"
                    ElseIf Scale = 1 Then
                        ScaleText = "dBA"
                    End If
                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Moisture
                    If Scale = 0 Then
                        ScaleText = "%"
                    ElseIf Scale = 1 Then
                        ScaleText = "m^3/m^3"
                    ElseIf Scale = 2 Then
                        ScaleText = "K-Ω/m"
                    ElseIf Scale = 3 Then
                        ScaleText = "a-w"
                    End If
                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Frequency
                    If Scale = 0 Then
                        ScaleText = "Hz"
                    ElseIf Scale = 1 Then
                        ScaleText = "kHz"
                    End If
                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Time
                    If Scale = 0 Then
                        ScaleText = "Seconds"
                    End If
                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Particulate_Matter_2_5
                    If Scale = 0 Then
                        ScaleText = "mole/m^3"
                    ElseIf Scale = 1 Then
                        ScaleText = "Absolute µg/m^3"
                    End If
                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Formaldehyde_CH2O_Level
                    If Scale = 0 Then
                        ScaleText = "mole/m^3"
                    End If
                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Radon_Concentration
                    If Scale = 0 Then
                        ScaleText = "bq/m^3"
                    ElseIf Scale = 1 Then
                        ScaleText = "pCi/L"
                    End If
                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Methane_Density_CH4,
                    ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Volatile_Organic_Compound,
                    ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Carbon_Monoxide_CO_Level,
                    ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Soil_Salinity
                    If Scale = 0 Then
                        ScaleText = "mole/m^3"
                    End If
                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Soil_Reactivity
                    If Scale = 0 Then
                        ScaleText = "pH"
                    End If
                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Heart_Rate
                    If Scale = 0 Then
                        ScaleText = "Bpm"
                    End If
                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Blood_Pressure
                    If Scale = 0 Then
                        ScaleText = "mmHg Systolic"
                    ElseIf Scale = 1 Then
                        ScaleText = "mmHg Diastolic"
                    End If
                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Muscle_Mass,
                    ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Fat_Mass,
                    ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Bone_Mass,
                    ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Total_Body_Water
                    If Scale = 0 Then
                        ScaleText = "Kg"
                    End If
                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Basic_Metabolic_Rate
                    If Scale = 0 Then
                        ScaleText = "Joules"
                    End If
                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Body_Mass_Index
                    If Scale = 0 Then
                        ScaleText = "BMI Index"
                    End If
                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Acceleration_X_Axis,
                    ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Acceleration_Y_Axis,
                    ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Acceleration_Z_Axis
                    If Scale = 0 Then
                        ScaleText = "m/s^2"
                    End If
            End Select

            Dim B() As Byte
            ' ReDim takes the upper bound, so B gets Length-4 bytes. Example: a 7-byte report
            ' yields a 3-byte value.
            ReDim B(DataIn.Length - 5)
            Array.Copy(DataIn, 4, B, 0, DataIn.Length - 4)
            ' p.Size picks the width. A Size larger than the bytes received makes the whole report
            ' return False.
            If Not ZWave_Bytes_to_Value(B, p.Size, Value) Then Return False

            ' Precision moves the decimal point. Raw 235 with precision 1 gives 23.5, and
            ' precision 0 leaves the value as it is.
            If p.Precision > 0 Then Value = Value / (10 ^ p.Precision)

            ' Conversion keys off ScaleText, so a temperature with a scale other than 0 or 1 is
            ' passed through unconverted.
            Select Case SensorType
                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Air_Temperature,
                    ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Dew_Point,
                    ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Water_Temperature,
                    ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Soil_Temperature,
                    ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Target_Temperature
                    'We must convert values since HomeSeer assumes temperature for a device managed by a plug-in is Celsius as 
                    'units=eUnits.Celsius, even though it will present based on the global setting.
                    If Globals.gGlobalTempScaleF Then
                        'Only change the setting if I change the value - otherwise the physical scale indicator is changed but not the value
                        'which results in incorrect scale/value combinations.
                        If ScaleText = "C" Then Value = Convert_C_to_F(Value, ScaleText)
                    Else
                        If ScaleText = "F" Then Value = Convert_F_to_C(Value, ScaleText)
                    End If
            End Select
        Catch ex As Exception
            LogError("Exception in Z-Wave Multilevel Sensor Report: " & ex.Message, Nothing, "")
            Return False
        End Try

        Return True
    End Function 'Handle_Sensor_Multilevel_Report

    ''' <summary>
    ''' Handle Alarm Sensor Command Class - Alarm_Sensor_Supported_Report
    ''' </summary>
    ''' <param name="bteIN">Data bytes</param>
    ''' <returns>Array of bytes with Alarm Sensor Types</returns>
    ''' <remarks></remarks>
    Friend Function Handle_SensorAlarm_Supported_Report(ByVal bteIN() As Byte) As ZW_ConstantsEnums.ZW_SENSOR_ALARM_TYPES()

        Dim alitmp As New List(Of ZW_ConstantsEnums.ZW_SENSOR_ALARM_TYPES)

        ' Layout: &H9C, &H04, a bitmask length, then the bitmask bytes. The length byte is only
        ' tested for zero, and the loop uses the real array length.
        If bteIN Is Nothing Then Return Nothing
        If bteIN.Length < 3 Then Return Nothing
        If bteIN(0) <> &H9C Then Return Nothing
        If bteIN(1) <> &H4 Then Return Nothing
        If bteIN(2) = 0 Then Return Nothing

        Try
            Dim num As Integer
            Dim AlarmType As ZW_ConstantsEnums.ZW_SENSOR_ALARM_TYPES

            For i As Integer = 3 To bteIN.Length - 1
                For c As Integer = 0 To 7
                    If (CLng(2 ^ c) And CLng(bteIN(i))) <> 0 Then
                        ' Bit c of bitmask byte i is alarm type (i-3)*8+c. Example: byte 4 bit 2
                        ' is type 10.
                        num = ((i - 3) * 8) + c
                        AlarmType = Nothing
                        ' A number that fails to parse is mapped to RETURN_FIRST_ALARM_SUPPORTED,
                        ' which the next line drops.
                        Try : AlarmType = System.Enum.Parse(GetType(ZW_ConstantsEnums.ZW_SENSOR_ALARM_TYPES), CStr(num)) : Catch : AlarmType = ZW_ConstantsEnums.ZW_SENSOR_ALARM_TYPES.RETURN_FIRST_ALARM_SUPPORTED : End Try
                        If AlarmType <> ZW_ConstantsEnums.ZW_SENSOR_ALARM_TYPES.RETURN_FIRST_ALARM_SUPPORTED Then alitmp.Add(AlarmType)
                    End If
                Next
            Next

            ' No set bits give Nothing, not an empty array.
            If alitmp.Count > 0 Then Return alitmp.ToArray

        Catch ex As Exception
            LogDebug("Exception in Alarm_Sensor_Supported_Report: " & ex.Message, Nothing, "")
            Return Nothing
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Handle Thermostat Setback Report for COMMAND_CLASS_THERMOSTAT_SETBACK Version 1 (v1)
    ''' </summary>
    ''' <param name="bteIN">Data bytes</param>
    ''' <param name="SourceNode">SendingNode id or 0 (ZERO) if unknown.</param>
    ''' <param name="SetBackType">Report SetBack Type information.</param>
    ''' <param name="SetBackState">Reported SetBack State information.</param>
    ''' <param name="SetBackValue">Reported SetBack Value information.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function Handle_Thermostat_Setback_Report(ByVal bteIN() As Byte, ByVal SourceNode As Byte,
                                                    ByRef SetBackType As ZW_ConstantsEnums.THERMOSTAT_SETBACK_REPORT_SETBACK_TYPE,
                                                    ByRef SetBackState As ZW_ConstantsEnums.THERMOSTAT_SETBACK_REPORT_SETBACK_STATE,
                                                    ByRef SetBackValue As Double) As Boolean

        ' Expected layout: &H47, &H03, setback type, setback state. The ByRef outputs can be
        ' partly set even when False is returned.
        If bteIN Is Nothing Then Return False
        If bteIN.Length < 4 Then Return False

        If bteIN(0) <> &H47 Then Return False   'COMMAND_CLASS_THERMOSTAT_SETBACK (0x47)
        If bteIN(1) <> &H3 Then Return False    'THERMOSTAT_SETBACK_REPORT  (0x03)
        'Input should look like: 0x47 0x3 0x3 0x01
        '                        0x47 0x3 Report Type=0x3(Current Mode Setback) State=0x1(SetBack = +/- value)
        Try

            ' Only the low two bits carry the type. A type above 2 returns False.
            SetBackType = CType(bteIN(2) And &H3, ZW_ConstantsEnums.THERMOSTAT_SETBACK_REPORT_SETBACK_TYPE)
            'Invalid Set Types
            If Convert.ToInt32(SetBackType) > 2 Then Return False

            ' Byte 3 is a signed 8-bit value, so &H80 through &HFF become -128 through -1.
            Dim i16 As Int16 = bteIN(3)
            If (bteIN(3) And &H80) <> 0 Then i16 = i16 - 256
            ' Every value up to 120, including zero and all negatives, is a setback in tenths of a
            ' degree. Example: &H0B gives 1.1 and &HF6 gives -1.0.
            If i16 < 121 Then                      'Typically 1 (aka 0.1) through 120; negatives are setbacks below the setpoint
                SetBackState = ZW_ConstantsEnums.THERMOSTAT_SETBACK_REPORT_SETBACK_STATE.SetBack      'SETBACK: In Celsius Scale. For example, '11/10th Celsius'.
                SetBackValue = i16 / 10             'Raw value includes sign indicator
            ElseIf i16 < 123 Then                   'Treat as SetBackState in 121 or 122
                ' 121 and 122 are stored as the state itself, with no setback value.
                SetBackState = CType(i16, ZW_ConstantsEnums.THERMOSTAT_SETBACK_REPORT_SETBACK_STATE)
                SetBackValue = 0
            Else
                ' 123 through 127 still set the state but return False.
                SetBackState = CType(i16, ZW_ConstantsEnums.THERMOSTAT_SETBACK_REPORT_SETBACK_STATE)
                SetBackValue = 0
                Return False
            End If

        Catch ex As Exception
            LogDebug("Exception processing THERMOSTAT SETBACK REPORT from " & SourceNode.ToString, Nothing, "")
            Return False
        End Try

        LogDebug("Thermostat Setback Report from " & SourceNode.ToString & ": Type=" & SetBackType.ToString & ", State=" & SetBackState.ToString & ", SetBackValue=" & SetBackValue.ToString, Nothing, "")

        Return True
    End Function

    ''' <summary>
    ''' Handle Thermostat Setpoint Report
    ''' </summary>
    ''' <param name="DataIn"></param>
    ''' <param name="Value"></param>
    ''' <param name="Scale"></param>
    ''' <param name="ScaleText"></param>
    ''' <param name="SetPoint"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function Handle_Thermostat_Setpoint_Report(ByVal DataIn() As Byte, ByRef Value As Double, ByRef Scale As Integer, ByRef ScaleText As String, ByRef SetPoint As ZW_ConstantsEnums.ZW_Thermostat_Setpoint_Set_Type) As Boolean
        ' Same layout as the sensor report, but with command class &H43. Byte 2 carries the
        ' setpoint type in its low four bits, and its upper bits are ignored.
        If DataIn Is Nothing Then Return False
        If DataIn.Length < 5 Then Return False
        If Not DataIn(0) = &H43 Then Return False   'COMMAND_CLASS_THERMOSTAT_SETPOINT (0x43)
        If Not DataIn(1) = &H3 Then Return False    'THERMOSTAT_SETPOINT_REPORT (0x03)
        Value = 0
        Scale = 1
        SetPoint = CType(&H63, ZW_ConstantsEnums.ZW_Thermostat_Setpoint_Set_Type)
        ScaleText = ""
        Try
            SetPoint = CType(DataIn(2) And &HF, ZW_ConstantsEnums.ZW_Thermostat_Setpoint_Set_Type)
            Dim p As New ZWSensor_PrecisionScaleSize
            p.Decode = DataIn(3)
            Scale = p.Scale
            ' Only scales 0 and 1 are named. Other scale numbers leave ScaleText empty.
            If Scale = 0 Then
                ScaleText = "C"
            ElseIf Scale = 1 Then
                ScaleText = "F"
            End If
            Dim B() As Byte
            ReDim B(DataIn.Length - 5)
            Array.Copy(DataIn, 4, B, 0, DataIn.Length - 4)
            If Not ZWave_Bytes_to_Value(B, p.Size, Value) Then Return False
            If p.Precision > 0 Then Value = Value / (10 ^ p.Precision)

            'We must convert values since HomeSeer assumes temperature for a device managed by a plug-in is Celsius as 
            'units=eUnits.Celsius, even though it will present based on the global setting.
            If Globals.gGlobalTempScaleF Then
                'Only change the setting if I change the value - otherwise the physical scale indicator is changed but not the value
                'which results in incorrect scale/value combinations.
                If Scale = 0 Then Value = Convert_C_to_F(Value, ScaleText)
            Else
                ' This check keys off the numeric Scale, not ScaleText. Scales other than 0 and 1
                ' are never converted in either branch.
                If Scale = 1 Then Value = Convert_F_to_C(Value, ScaleText)
            End If

        Catch ex As Exception
            LogError("Exception in Z-Wave Thermostat Setpoint Report: " & ex.Message, Nothing, "")
            Return False
        End Try

        Return True
    End Function 'Handle_Thermostat_Setpoint_Report

    ''' <summary>
    ''' Get the list of suporrted modes passed by one byte(s) starting at index 2 of SupportBytes param
    ''' </summary>
    ''' <param name="SupportBytes"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function ZW_Thermostat_Mode_SupportList(ByVal SupportBytes() As Byte) As ZW_ConstantsEnums.ZW_Thermostat_Mode_Type()
        ' Layout: &H40, &H05, then bitmask bytes. Bit b of byte i is mode (i-2)*8+b, so byte 3 bit
        ' 1 is mode 9. A bad header gives Nothing, while a valid report with no bits set gives an
        ' empty array. Mode numbers are not checked against the enum.
        If SupportBytes Is Nothing Then Return Nothing
        If SupportBytes.Length < 3 Then Return Nothing
        If Not SupportBytes(0) = &H40 Then Return Nothing 'COMMAND_CLASS_THERMOSTAT_MODE (0x40)
        If Not SupportBytes(1) = &H5 Then Return Nothing 'THERMOSTAT_MODE_SUPPORTED_REPORT (0x5)

        Dim nByte As Integer    'Byte offset position index
        Dim ModeBit As Byte     'Value of each mode bitmask
        Dim ModeValue As Integer    'Numeric enum value of each mode bitmask
        Dim Modes As New List(Of ZW_ConstantsEnums.ZW_Thermostat_Mode_Type)

        For i As Integer = 2 To SupportBytes.Length - 1

            nByte = i - 2   'Settings start after Byte(1)

            'Test each bit to see if that mode is supported in byte values starting with byte(2)
            For b As Byte = 0 To 7
                ModeBit = CByte(2 ^ b)
                If (SupportBytes(i) And ModeBit) > 0 Then
                    'Get the mode set in this bit position.
                    ModeValue = b + (nByte * 8)
                    Modes.Add(CType(CByte(ModeValue), ZW_ConstantsEnums.ZW_Thermostat_Mode_Type))
                End If
            Next
        Next
        Return Modes.ToArray
    End Function

    ''' <summary>
    ''' Test for a specific Thermostat Mode support for Input SupportBytes passed by one byte(s) starting at index 2 of SupportBytes param
    ''' </summary>
    ''' <param name="SupportBytes"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function ZW_Thermostat_Mode_Supports(ByVal SupportBytes() As Byte, ByVal ThisMode As ZW_ConstantsEnums.ZW_Thermostat_Mode_Type) As Boolean
        If SupportBytes Is Nothing Then Return False
        If SupportBytes.Length < 3 Then Return False
        If Not SupportBytes(0) = &H40 Then Return False 'COMMAND_CLASS_THERMOSTAT_MODE (0x40)
        If Not SupportBytes(1) = &H5 Then Return False 'THERMOSTAT_MODE_SUPPORTED_REPORT (0x5)
        ' Modes with no enum member are rejected before the bit test.
        If Not System.Enum.IsDefined(GetType(ZW_ConstantsEnums.ZW_Thermostat_Mode_Type), ThisMode) Then Return False

        ' This is the reverse of the list mapping: mode 9 is byte index 3 with mask &H02. A mode
        ' beyond the bytes received counts as unsupported.
        Dim ModeValue As Integer = Convert.ToInt32(ThisMode)
        Dim nByte As Integer = CInt(Math.Floor(ModeValue / 8))    'Byte offset position index
        Dim nBit As Integer = ModeValue Mod 8   'Bit offset position index
        Dim ModeBit As Byte = CByte(2 ^ nBit)  'Value of each mode bitmask

        'Test each bit to see if that mode is supported in byte values starting with byte(2)
        If (nByte + 2) > SupportBytes.Length - 1 Then Return False
        If (SupportBytes(nByte + 2) And ModeBit) > 0 Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Gets the list of suporrted modes starting at index 2 of SupportBytes param
    ''' </summary>
    ''' <param name="SupportBytes"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function ZW_Thermostat_Fan_Mode_SupportList(ByVal SupportBytes() As Byte) As ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type()
        ' Same bit layout as the mode list, but under command class &H44.
        If SupportBytes Is Nothing Then Return Nothing
        If SupportBytes.Length < 3 Then Return Nothing
        If Not SupportBytes(0) = &H44 Then Return Nothing 'COMMAND_CLASS_THERMOSTAT_FAN_MODE (0x44)
        If Not SupportBytes(1) = &H5 Then Return Nothing 'THERMOSTAT_FAN_MODE_SUPPORTED_REPORT (0x5)

        Dim nByte As Integer    'Byte offset position index
        Dim ModeBit As Byte     'Value of each mode bitmask
        Dim ModeValue As Integer    'Numeric enum value of each mode bitmask
        Dim Modes As New List(Of ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type)

        For i As Integer = 2 To SupportBytes.Length - 1

            nByte = i - 2   'Settings start after Byte(1)

            'Test each bit to see if that mode is supported in byte values starting with byte(2)
            For b As Byte = 0 To 7
                ModeBit = CByte(2 ^ b)
                If (SupportBytes(i) And ModeBit) > 0 Then
                    'Get the mode set in this bit position.
                    ModeValue = b + (nByte * 8)
                    Modes.Add(CType(CByte(ModeValue), ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type))
                End If
            Next
        Next
        Return Modes.ToArray
    End Function

    ''' <summary>
    ''' Test for a specific Fan Mode for Input SupportBytes passed by one byte(s) starting at index 2 of SupportBytes param
    ''' </summary>
    ''' <param name="SupportBytes"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function ZW_Thermostat_Mode_Supports(ByVal SupportBytes() As Byte, ByVal ThisMode As ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type) As Boolean
        ' Fan-mode counterpart of the check above, chosen by the enum type of ThisMode. A fan mode
        ' must be passed typed as ZW_Thermostat_Fan_Mode_Type, or the plain mode overload runs.
        If SupportBytes Is Nothing Then Return False
        If SupportBytes.Length < 3 Then Return False
        If Not SupportBytes(0) = &H44 Then Return False 'COMMAND_CLASS_THERMOSTAT_FAN_MODE (0x44)
        If Not SupportBytes(1) = &H5 Then Return False 'THERMOSTAT_FAN_MODE_SUPPORTED_REPORT (0x5)
        If Not System.Enum.IsDefined(GetType(ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type), ThisMode) Then Return False

        Dim ModeValue As Integer = Convert.ToInt32(ThisMode)
        Dim nByte As Integer = CInt(Math.Floor(ModeValue / 8))    'Byte offset position index
        Dim nBit As Integer = ModeValue Mod 8   'Bit offset position index
        Dim ModeBit As Byte = CByte(2 ^ nBit)  'Value of each mode bitmask

        'Test each bit to see if that mode is supported in byte values starting with byte(2)
        If (nByte + 2) > SupportBytes.Length - 1 Then Return False
        If (SupportBytes(nByte + 2) And ModeBit) > 0 Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' In the future some setpoint types may have similar setpoint type numer/name so this function collects the user friendly part of the name.
    ''' 'v?_' + Name of the Setpoint Type.
    ''' </summary>
    ''' <param name="Mode">Setpoint Mode = Property (e.g. Heating, Cooling, etc.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function Thermostat_Setpoint_Mode_Name(ByVal Mode As ZW_ConstantsEnums.ZW_Thermostat_Setpoint_Set_Type) As String
        Dim ModeName As String = ""
        Try
            ' Example: v2_Energy_Save_Heating becomes Energy Save Heating. v1_Heating_1 becomes
            ' Heating with a trailing space, because _1 is turned into a space before the other
            ' underscores are replaced.
            ModeName = Mode.ToString  'e.g. 'v1_Heating_1' = 'Heating_1', 'v1_Heating_2' = 'Heating_2'
            If ModeName.StartsWith("v") Then
                ' A name starting with v and shorter than three characters throws here, and the
                ' Catch returns an empty string.
                If ModeName.Substring(2, 1) = "_" Then ModeName = ModeName.Substring(3)
            End If
            ModeName = ModeName.Replace("_1", " ")
            ModeName = ModeName.Replace("_", " ")
            Return ModeName
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Gets the list of suporrted modes starting at index 2 of SupportBytes param
    ''' </summary>
    ''' <param name="SupportBytes"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function ZW_Thermostat_Setpoint_SupportList(ByVal SupportBytes() As Byte) As ZW_ConstantsEnums.ZW_Thermostat_Setpoint_Set_Type()
        If SupportBytes Is Nothing Then Return Nothing
        If SupportBytes.Length < 3 Then Return Nothing
        If Not SupportBytes(0) = &H43 Then Return Nothing 'COMMAND_CLASS_THERMOSTAT_SETPOINT (0x43)
        If Not SupportBytes(1) = &H5 Then Return Nothing 'THERMOSTAT_SETPOINT_SUPPORTED_REPORT (0x5)

        Dim nByte As Integer    'Byte offset position index
        Dim ModeBit As Byte     'Value of each mode bitmask
        Dim ModeValue As ZW_ConstantsEnums.ZW_Thermostat_Setpoint_Supported_Bitmask    'Enum value of each mode bitmask
        Dim SetPoints As New List(Of ZW_ConstantsEnums.ZW_Thermostat_Setpoint_Set_Type)

        For i As Integer = 2 To SupportBytes.Length - 1

            nByte = i - 2   'Settings start after Byte(1)

            'Test each bit to see if that mode is supported in byte values starting with byte(2)
            For b As Byte = 0 To 7
                ModeBit = CByte(2 ^ b)
                If (SupportBytes(i) And ModeBit) > 0 Then
                    'Get the mode set in this bit position.
                    ModeValue = CType((1 << b), ZW_ConstantsEnums.ZW_Thermostat_Setpoint_Supported_Bitmask)                                  'Get Value just assuming 8 bits per byte
                    ModeValue = CType((CInt(ModeValue) << (nByte * 8)), ZW_ConstantsEnums.ZW_Thermostat_Setpoint_Supported_Bitmask)    'Adjust for bits per byte > 8
                    If System.Enum.IsDefined(GetType(ZW_ConstantsEnums.ZW_Thermostat_Setpoint_Supported_Bitmask), ModeValue) Then
                        ' Only these nine setpoints are returned. Any other set bit is dropped,
                        ' even if it is defined in the bitmask enum.
                        Select Case ModeValue
                            Case ZW_ConstantsEnums.ZW_Thermostat_Setpoint_Supported_Bitmask.v1_Heating_1 : SetPoints.Add(ZW_ConstantsEnums.ZW_Thermostat_Setpoint_Set_Type.v1_Heating_1)
                            Case ZW_ConstantsEnums.ZW_Thermostat_Setpoint_Supported_Bitmask.v1_Cooling_1 : SetPoints.Add(ZW_ConstantsEnums.ZW_Thermostat_Setpoint_Set_Type.v1_Cooling_1)
                            Case ZW_ConstantsEnums.ZW_Thermostat_Setpoint_Supported_Bitmask.v1_Furnace : SetPoints.Add(ZW_ConstantsEnums.ZW_Thermostat_Setpoint_Set_Type.v1_Furnace)
                            Case ZW_ConstantsEnums.ZW_Thermostat_Setpoint_Supported_Bitmask.v1_Dry_Air : SetPoints.Add(ZW_ConstantsEnums.ZW_Thermostat_Setpoint_Set_Type.v1_Dry_Air)
                            Case ZW_ConstantsEnums.ZW_Thermostat_Setpoint_Supported_Bitmask.v1_Moist_Air : SetPoints.Add(ZW_ConstantsEnums.ZW_Thermostat_Setpoint_Set_Type.v1_Moist_Air)
                            Case ZW_ConstantsEnums.ZW_Thermostat_Setpoint_Supported_Bitmask.v1_Auto_Changeover : SetPoints.Add(ZW_ConstantsEnums.ZW_Thermostat_Setpoint_Set_Type.v1_Auto_Changeover)
                            Case ZW_ConstantsEnums.ZW_Thermostat_Setpoint_Supported_Bitmask.v2_Energy_Save_Heating : SetPoints.Add(ZW_ConstantsEnums.ZW_Thermostat_Setpoint_Set_Type.v2_Energy_Save_Heating)
                            Case ZW_ConstantsEnums.ZW_Thermostat_Setpoint_Supported_Bitmask.v2_Energy_Save_Cooling : SetPoints.Add(ZW_ConstantsEnums.ZW_Thermostat_Setpoint_Set_Type.v2_Energy_Save_Cooling)
                            Case ZW_ConstantsEnums.ZW_Thermostat_Setpoint_Supported_Bitmask.v2_Away_Heating : SetPoints.Add(ZW_ConstantsEnums.ZW_Thermostat_Setpoint_Set_Type.v2_Away_Heating)
                        End Select
                    End If
                End If
            Next
        Next
        Return SetPoints.ToArray
    End Function

    ''' <summary>
    ''' convert input setback state  to a string to display
    ''' </summary>
    ''' <param name="State"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function Get_Climate_Control_Setback_State_String(ByVal State As Int16) As String
        ' State is the unsigned raw byte, from 0 to 255. Values 128 to 255 are the negative half,
        ' so 246 shows as Setback -1 Degrees and 15 shows as Setback 1.5 Degrees. Values outside 0
        ' to 255 give UNKNOWN Value.
        Try
            Select Case State
                Case 0 : Return "Setback Off"
                Case 1 To 120 : Return "Setback " & (State / 10).ToString & " Degrees"
                Case 121 : Return "Frost Protection"
                Case 122 : Return "Energy Saving Mode"
                Case 123 To 126 : Return "Reserved State Value"
                Case 127 : Return "Unused State Value"
                Case 128 To 255 : Return "Setback " & ((State - 256) / 10).ToString & " Degrees"
                Case Else : Return "UNKNOWN Value"
            End Select
        Catch ex As Exception
            LogDebug("Exception getting climate control setback state string for value " & Hex(State) & ": " & ex.Message, Nothing, "")
        End Try
        Return "Unknown - Error"
    End Function

    ''' <summary>
    ''' Gets the Library version from the RPC return text
    ''' </summary>
    ''' <param name="sIn">RPC Text (e.g. "Lib:002/App:001")</param>
    ''' <returns>Library float or -1 if invalid.</returns>
    ''' <remarks></remarks>
    Friend Function ZWave_Lib_Version(ByVal sIn As String) As Single
        ' Example: Lib:002/App:001 reduces to 002//001, and part 0 gives 2. Convert.ToSingle uses
        ' the current culture, and a non-numeric part throws to the caller.
        If StringIsNullOrEmpty(sIn) Then Return -1
        If Not sIn.ToLower.Contains("lib:") Then Return -1
        If Not sIn.ToLower.Contains("app:") Then Return -1
        Dim s As String = sIn.ToLower.Replace("lib:", "")
        s = s.ToLower.Replace("app:", "/").Trim
        Dim ss() As String = s.Split("/"c)
        Return Convert.ToSingle(ss(0).Trim)
    End Function

    ''' <summary>
    ''' Gets the Application version from the RPC return text
    ''' </summary>
    ''' <param name="sIn">RPC Text (e.g. "Lib:002/App:005")</param>
    ''' <returns>App float or -1 if invalid</returns>
    ''' <remarks></remarks>
    Friend Function ZWave_App_Version(ByVal sIn As String) As Single
        ' The conversion is not guarded, so a part that does not parse throws to the caller.
        If StringIsNullOrEmpty(sIn) Then Return -1
        If Not sIn.ToLower.Contains("lib:") Then Return -1
        If Not sIn.ToLower.Contains("app:") Then Return -1
        Dim s As String = sIn.ToLower.Replace("lib:", "")
        s = s.ToLower.Replace("app:", "/").Trim
        Dim ss() As String = s.Split("/"c)
        Return Convert.ToSingle(ss(1).Trim)
    End Function

    ''' <summary>
    ''' Return Zensys Version Information based on the Library Version as input
    ''' </summary>
    ''' <param name="LibIn">Library Version as string</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function Translate_ZW_Lib_Num(ByVal LibIn As String) As ZW_ConstantsEnums.ZWVersionInfo
        ' Looks up the version table by the library text, reshaped to the form of the ZDK column
        ' keys. Every failure path returns Default_, whose zero VerMajor and VerMinor make
        ' Translate_ZW_Lib show Unknown.
        Dim vinfo, VLocal, Default_ As ZW_ConstantsEnums.ZWVersionInfo
        Default_ = Nothing
        Default_.VerMajor = 0
        Default_.VerMinor = 0
        Default_.ZDK = 0
        Default_.Beta = "Unknown"
        Default_.Patch = ""
        If LibIn Is Nothing Then Return Default_
        If String.IsNullOrEmpty(LibIn.Trim) Then Return Default_
        Dim libStr As String = LibIn.Trim

        'Incoming may = "Z-Wave 2.4 Beta"
        libStr = Replace(libStr, "Z-Wave", "")
        ' Only reached when the prefix had other casing. The whole string is then lowercased, so
        ' Patch and Beta are put back in the casing the table uses.
        If libStr.ToLower.Contains("wave") Then
            libStr = Replace(libStr.ToLower, "z-wave", "")
            libStr = Replace(libStr, "patch", "Patch")
            libStr = Replace(libStr, "beta", "Beta")
        End If
        If Not libStr.Contains(".") Then Return Default_

        ' These must run before the padding below, or 2.6 would become 2.60 instead of 2.06.
        Select Case libStr.Trim
            Case "2.6" : libStr = "2.06"
            Case "2.7" : libStr = "2.07"
            Case "2.9" : libStr = "2.09"
        End Select

        ' Pads three-character versions to two decimals, so 2.4 becomes 2.40.
        If libStr.Trim.Length = 3 Then libStr = libStr.Trim & "0"

        ' The table counts as loaded only above 10 entries. A smaller table is rebuilt from the
        ' resource on every call.
        If ZWVers IsNot Nothing AndAlso ZWVers.Count > 10 Then
            Try
                ' A missing key yields Nothing, which leaves VLocal zeroed. The next line catches
                ' that case.
                VLocal = ZWVers(libStr.Trim)
            Catch ex As Exception
                VLocal = Nothing
            End Try
            If VLocal.VerMajor < 1 And VLocal.VerMinor < 1 Then Return Default_
        Else
            ZWVers = New SortedList
            Dim L As Boolean = False
            Dim txt As String = ""
            L = GetASCIIResourceToString("ZW_Versions.dat", txt)
            If Not L Then
                LogError("Unknown error retrieving and parsing the Z-Wave Version Information file.", Nothing, "")
                Return Default_
            End If
            If Not txt.Contains(vbCr) Or Not txt.Contains(",") Then
                LogError("(A) The Z-Wave Version Information file appears incorrect or corrupted.", Nothing, "")
                Return Default_
            End If

            ' Lines are split on CR only. A following LF stays at the start of the next line, and
            ' Trim removes it.
            Dim lin() As String = Split(txt, vbCr)
            If lin Is Nothing Or lin.Count < 10 Then
                LogError("(B) The Z-Wave Version Information file appears incorrect or corrupted.", Nothing, "")
                Return Default_
            End If
            Dim Cult As System.Globalization.CultureInfo = Nothing
            Try
                ' Parsing uses en-US, so the data file's decimal points read the same under any
                ' machine culture.
                Cult = New System.Globalization.CultureInfo("en-US")
            Catch ex As Exception
                Cult = Nothing
            End Try
            If Cult Is Nothing Then
                LogError("Failed to get the proper culture reference for converting the Z-Wave version data file.", Nothing, "")
                Return Default_
            End If

            Dim v1 As Single
            For i As Integer = 0 To lin.Count - 1
                If lin(i) Is Nothing Then Continue For
                If String.IsNullOrEmpty(lin(i).Trim) Then Continue For
                ' Lines starting with an apostrophe or a question mark are comments in the data
                ' file.
                If lin(i).Trim.StartsWith("'") Then Continue For
                If lin(i).Trim.StartsWith("?") Then Continue For
                If Not lin(i).Contains(",") Then Continue For
                'VerMajor, VerMinor, BetaText,Patch_Text, ZDK
                Dim lin2() As String = Split(Replace(lin(i), vbTab, ""), ",")
                If lin2 Is Nothing Then Continue For
                If lin2.Length < 5 Then Continue For
                vinfo = Nothing
                Try
                    vinfo.VerMajor = Convert.ToSingle(lin2(0).Trim, Cult)
                Catch
                    Continue For
                End Try
                If lin2(1) Is Nothing Then lin2(1) = "0"
                If String.IsNullOrEmpty(lin2(1).Trim) Then lin2(1) = "0"
                Try
                    vinfo.VerMinor = Convert.ToInt32(lin2(1).Trim, Cult)
                Catch
                    Continue For
                End Try
                If lin2(2) Is Nothing Then lin2(2) = ""
                vinfo.Beta = lin2(2).Trim
                If lin2(3) Is Nothing Then lin2(3) = ""
                vinfo.Patch = lin2(3).Trim
                If lin2(4) Is Nothing Then Continue For
                If String.IsNullOrEmpty(lin2(4).Trim) Then Continue For
                Try
                    v1 = Convert.ToSingle(lin2(4).Trim, Cult)
                Catch
                    Continue For
                End Try
                vinfo.ZDK = v1
                Try
                    ' The key is the ZDK text exactly as written, not the parsed number, so
                    ' lookups must supply the same digits. For a duplicate key, Add throws and the
                    ' first row is kept.
                    ZWVers.Add(lin2(4).Trim, vinfo)
                Catch
                End Try
            Next

        End If
        ' Shared lookup for the cached table and a table just loaded. Here a missing key returns a
        ' zeroed entry, not Default_.
        If ZWVers IsNot Nothing Then
            If ZWVers.Count > 10 Then
                Try
                    VLocal = ZWVers(libStr.Trim)
                Catch ex As Exception
                    Return Default_
                End Try
                Return VLocal
            End If
        End If
        Return Default_
    End Function 'Translate_ZW_Lib_Num

    ''' <summary>
    ''' Get Zensys Version Information based on the Library Version as input.
    ''' Note that Zensys overlapped some Z-Wave2 and Z-Wave+ libraries so if using an enum you can't use a single value
    ''' there must now be two keys to identify a Z-Wave+ library in Z-Wave 2 era vs. an original Z-Wave+ library number
    ''' </summary>
    ''' <param name="LibIn">Library Number as a float (single)</param>
    ''' <returns></returns>
    ''' <remarks>Use Translate_ZW_Lib_Num(LibIn as String) preferrably
    ''' to imply Z-Wave+ vs. original Z-Wave if desired.</remarks>
    Friend Function Translate_ZW_Lib_Num(ByVal LibIn As Single) As ZW_ConstantsEnums.ZWVersionInfo
        Dim vinfo, VLocal, Default_ As ZW_ConstantsEnums.ZWVersionInfo
        Default_ = Nothing
        Default_.VerMajor = 0
        Default_.VerMinor = 0
        Default_.ZDK = 0
        Default_.Beta = "Unknown"
        Default_.Patch = ""
        ' Zero means no version.
        If LibIn = 0 Then Return Default_

        ' Single-digit minors are rewritten to two-digit form before formatting, so 4.5 is looked
        ' up as 4.05, not 4.50.
        Select Case LibIn
            Case 4.5F : LibIn = 4.05F
            Case 2.6F : LibIn = 2.06F
            Case 2.7F : LibIn = 2.07F
            Case 2.9F : LibIn = 2.09F
        End Select

        If ZWVers IsNot Nothing AndAlso ZWVers.Count > 10 Then
            Try
                ' Keys are formatted with two decimals, so 6.5 becomes 6.50, matching the padding
                ' in the String overload.
                VLocal = ZWVers(LibIn.ToString("##0.00", System.Globalization.CultureInfo.InvariantCulture))
            Catch ex As Exception
                VLocal = Nothing
            End Try
            If VLocal.VerMajor < 1 And VLocal.VerMinor < 1 Then Return Default_
        Else
            ZWVers = New SortedList
            Dim L As Boolean = False
            Dim txt As String = ""
            L = GetASCIIResourceToString("ZW_Versions.dat", txt)
            If Not L Then
                LogError("Unknown error retrieving and parsing the Z-Wave Version Information file.", Nothing, "")
                Return Default_
            End If
            If Not txt.Contains(vbCr) Or Not txt.Contains(",") Then
                LogError("(A) The Z-Wave Version Information file appears incorrect or corrupted.", Nothing, "")
                Return Default_
            End If

            Dim lin() As String = Split(txt, vbCr)
            If lin Is Nothing Or lin.Count < 10 Then
                LogError("(B) The Z-Wave Version Information file appears incorrect or corrupted.", Nothing, "")
                Return Default_
            End If
            Dim Cult As System.Globalization.CultureInfo = Nothing
            Try
                Cult = New System.Globalization.CultureInfo("en-US")
            Catch ex As Exception
                Cult = Nothing
            End Try
            If Cult Is Nothing Then
                LogError("Failed to get the proper culture reference for converting the Z-Wave version data file.", Nothing, "")
                Return Default_
            End If

            Dim v1 As Single
            For i As Integer = 0 To lin.Count - 1
                If lin(i) Is Nothing Then Continue For
                If String.IsNullOrEmpty(lin(i).Trim) Then Continue For
                If lin(i).Trim.StartsWith("'") Then Continue For
                If lin(i).Trim.StartsWith("?") Then Continue For
                If Not lin(i).Contains(",") Then Continue For
                'VerMajor, VerMinor, BetaText,Patch_Text, ZDK
                Dim lin2() As String = Split(Replace(lin(i), vbTab, ""), ",")
                If lin2 Is Nothing Then Continue For
                If lin2.Length < 5 Then Continue For
                vinfo = Nothing
                Try
                    vinfo.VerMajor = Convert.ToSingle(lin2(0).Trim, Cult)
                Catch
                    Continue For
                End Try
                If lin2(1) Is Nothing Then lin2(1) = "0"
                If String.IsNullOrEmpty(lin2(1).Trim) Then lin2(1) = "0"
                Try
                    vinfo.VerMinor = Convert.ToInt32(lin2(1).Trim, Cult)
                Catch
                    Continue For
                End Try
                If lin2(2) Is Nothing Then lin2(2) = ""
                vinfo.Beta = lin2(2).Trim
                If lin2(3) Is Nothing Then lin2(3) = ""
                vinfo.Patch = lin2(3).Trim
                If lin2(4) Is Nothing Then Continue For
                If String.IsNullOrEmpty(lin2(4).Trim) Then Continue For
                Try
                    v1 = Convert.ToSingle(lin2(4).Trim, Cult)
                Catch
                    Continue For
                End Try
                vinfo.ZDK = v1
                Try
                    ZWVers.Add(lin2(4).Trim, vinfo)
                Catch
                End Try
            Next

        End If
        If ZWVers IsNot Nothing Then
            If ZWVers.Count > 10 Then
                Try
                    VLocal = ZWVers(LibIn.ToString("##0.00", System.Globalization.CultureInfo.InvariantCulture))
                Catch ex As Exception
                    Return Default_
                End Try
                Return VLocal
            End If
        End If
        Return Default_
    End Function 'Translate_ZW_Lib_Num

    ''' <summary>
    ''' Get Full String based on ZW Library Version as string
    ''' </summary>
    ''' <param name="LibIn">Library Version as string</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function Translate_ZW_Lib(ByVal LibIn As String) As String
        Return Translate_ZW_Lib(Translate_ZW_Lib_Num(LibIn))
    End Function

    ''' <summary>
    ''' Get Full String based on ZW Library Version as float (Single)
    ''' </summary>
    ''' <param name="LibIn">Library Version as float (Single)</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function Translate_ZW_Lib(ByVal LibIn As Single) As String
        Return Translate_ZW_Lib(Translate_ZW_Lib_Num(LibIn))
    End Function

    ''' <summary>
    ''' Get Full String based on ZW Library Version info struct
    ''' </summary>
    ''' <param name="V"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function Translate_ZW_Lib(ByVal V As ZW_ConstantsEnums.ZWVersionInfo) As String
        ' Both parts zero means the version was not found. Example: VerMajor 6.51, VerMinor 3,
        ' Beta "Beta" and no patch give ZDK 6.51.3 Beta.
        If V.VerMajor + V.VerMinor = 0 Then Return "Unknown"
        Dim s As String = V.VerMajor.ToString("##0.00")
        If V.VerMinor > 0 Then s = s & "." & V.VerMinor.ToString("##0")
        If V.Beta Is Nothing Then V.Beta = ""
        If Not String.IsNullOrEmpty(V.Beta.Trim) Then s = s & " " & V.Beta.Trim
        If V.Patch Is Nothing Then V.Patch = ""
        If Not String.IsNullOrEmpty(V.Patch.Trim) Then s = s & " " & V.Patch.Trim
        Return "ZDK " & s
    End Function

    ''' <summary>
    ''' True only when the table entry's VerMajor is at least 4.5. An unknown library gives False.
    ''' </summary>
    Friend Function Translate_ZW_Lib_For_Security(ByVal LibIn As String) As Boolean

        If String.IsNullOrEmpty(LibIn) Then Return False
        Dim libStr As String = LibIn.Trim

        'Incoming may = "Z-Wave 2.4 Beta"
        libStr = Replace(libStr, "Z-Wave", "")

        Dim vi As ZW_ConstantsEnums.ZWVersionInfo
        vi = Translate_ZW_Lib_Num(libStr)
        If vi.VerMajor + vi.VerMinor = 0 Then Return False

        If vi.VerMajor >= 4.5 Then Return True

        Return False
    End Function 'Translate_ZW_Lib_For_Security

    ''' <summary>
    ''' Load SimpleAVCommands collection if not setup.
    ''' </summary>
    ''' <returns>Success=True; else failed (most likely due to invalid path to *.DAT file).
    ''' Note that the collection can be accessed directly, but if any lookups are needed
    ''' only get the collection by directly typing/accessing it then check that it has data after
    ''' calling this function.</returns>
    Friend Function Process_SimpleAVCommands() As Boolean

        ' More than 10 entries counts as loaded. Otherwise the dictionary is replaced and the file
        ' is reloaded, so a short file is re-read on each call.
        If SimpleAVCommands IsNot Nothing Then
            If SimpleAVCommands.Count > 10 Then
                Return True
            End If
        End If
        SimpleAVCommands = New Concurrent.ConcurrentDictionary(Of Integer, clsSimpleAVCommandRec)

        Dim L As Boolean = False
        Dim txt As String = ""
        L = GetASCIIResourceToString("SimpleAVControlCommands.dat", txt)
        If Not L Then
            LogError("Unknown error retrieving and parsing the Z-Wave Simple AV Commands file.", Nothing, "")
            Return False
        End If

        If Not txt.Contains(vbCr) Or Not txt.Contains(",") Then
            LogError("(A) The Z-Wave Simple AV Commands file appears incorrect or corrupted.", Nothing, "")
            Return False
        End If


        ' TextFieldParser reads from a stream, so the text is wrapped as UTF-8 bytes, the parser's
        ' default encoding.
        Dim textStream As System.IO.MemoryStream = New System.IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(txt))
        Dim parser As Microsoft.VisualBasic.FileIO.TextFieldParser = New Microsoft.VisualBasic.FileIO.TextFieldParser(textStream)
        parser.TextFieldType = FileIO.FieldType.Delimited
        parser.Delimiters = New String() {","}
        ' Quoted fields may contain commas.
        parser.HasFieldsEnclosedInQuotes = True
        Dim items_in_line() As String
        Dim ritm As clsSimpleAVCommandRec = Nothing
        While Not parser.EndOfData
            Try
                ritm = New clsSimpleAVCommandRec
                items_in_line = parser.ReadFields
                If items_in_line Is Nothing Then Continue While
                ' Field 0 must be a positive integer command number. Any other row is skipped.
                If Integer.TryParse(items_in_line(0), ritm.CommandNo) Then
                    If ritm.CommandNo < 1 Then Continue While
                    Try
                        ' A row with only a number has no field 1. The exception is swallowed and
                        ' the record keeps its initial label.
                        ritm.Label = items_in_line(1)
                        If ritm.Label Is Nothing Then ritm.Label = ""
                    Catch
                    End Try
                    Try
                        If items_in_line.Length > 2 Then
                            ritm.Description = items_in_line(2)
                            If ritm.Description Is Nothing Then ritm.Description = ""
                        End If
                    Catch
                    End Try
                    Try
                        ' A duplicate command number keeps the first row and logs the later ones.
                        If Not SimpleAVCommands.TryAdd(ritm.CommandNo, ritm) Then
                            LogDebug("Simple AV Command " & ritm.CommandNo.ToString & " could not be added to the collection.", Nothing, "")
                        End If
                    Catch
                    End Try
                Else
                    Continue While  'Do not add to the collection
                End If
            Catch ex As Microsoft.VisualBasic.FileIO.MalformedLineException
                LogDebug("Simple AV Command Data File Line " & ex.Message & "is not valid and will be skipped.", Nothing, "")
            End Try
        End While 'Read Entire File
        ' The count is logged before the size check, so a load of 10 or fewer entries is logged
        ' yet still returns False.
        LogInfo(SimpleAVCommands.Count.ToString & " Simple AV Control Command Class Control Commands have been loaded successfully.", Nothing, "")
        If SimpleAVCommands IsNot Nothing Then
            If SimpleAVCommands.Count > 10 Then
                Return True
            End If
        End If

        Return False
    End Function


    ''' <summary>
    ''' Make sure valid node id
    ''' </summary>
    ''' <param name="NodeID">Node ID</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function ValidNode(ByVal NodeID As Integer) As Boolean
        ' Node IDs run from 1 to 232. Zero and anything above 232 are rejected.
        If NodeID < 1 Then Return False
        If NodeID > 232 Then Return False
        Return True
    End Function

    ''' <summary>
    ''' A Home ID must be exactly four bytes with at least one non-zero byte.
    ''' </summary>
    Friend Function ValidHomeID(ByVal HID() As Byte) As Boolean
        If HID Is Nothing Then Return False
        If Not HID.Length = 4 Then Return False
        If HID(0) = 0 And HID(1) = 0 And HID(2) = 0 And HID(3) = 0 Then Return False
        Return True
    End Function

    Friend Function ValidNode(ByRef dv As clsZWaveDevice) As Boolean
        If dv Is Nothing Then Return False
        Return ValidNode(CInt(dv.Node_ID))
    End Function

    Friend Function InvalidNode(ByVal NodeID As Integer) As Boolean
        If NodeID < 1 Then Return True
        If NodeID > 232 Then Return True
        Return False
    End Function

    Friend Function InvalidNode(ByRef dv As clsZWaveDevice) As Boolean
        ' Nothing is neither valid nor invalid: ValidNode and InvalidNode both return False for
        ' it.
        If dv Is Nothing Then Return False
        Return InvalidNode(CInt(dv.Node_ID))
    End Function

    ''' <summary>
    ''' Return if to Poll Node, Get Level, or Do Nothing per manufacturer information
    ''' </summary>
    ''' <param name="zd">zDevice</param>
    ''' <returns>ZW_ConstantsEnums.PollNODE_or_GetLevel</returns>
    ''' <remarks></remarks>
    Friend Function IsPolledorGetLevelByNIFReceipt(ByRef zd As clsZWaveDevice) As ZW_ConstantsEnums.PollNode_or_GetLevel
        If zd Is Nothing Then Return ZW_ConstantsEnums.PollNode_or_GetLevel.Do_Nothing
        If zd.ZWData Is Nothing Then Return ZW_ConstantsEnums.PollNode_or_GetLevel.Do_Nothing
        If zd.HSDV Is Nothing Then Return ZW_ConstantsEnums.PollNode_or_GetLevel.Do_Nothing           'If we've not yet created HomeSeer Device then ignore
        ' Checked before the list below. Manufacturer &H05 with a product type above &H4840 always
        ' uses Get Level.
        If zd.ZWRoot.Manufacturer_ID = &H5 And zd.ZWRoot.Manufacturer_Prod_Type > &H4840 Then Return ZW_ConstantsEnums.PollNode_or_GetLevel.Get_Level  'Use GetLevel # on these devices
        Select Case zd.ZWROOT.Manufacturer_ID
            Case &H60, &H63, &H113, &H14F, &H184 '96, 99, 275, 335, 388
                ' For the listed manufacturers, a standalone device uses Get Level, and any other
                ' relationship is polled.
                If zd.HSDV.Relationship(Nothing) = HomeSeerAPI.Enums.eRelationship.Standalone Then Return ZW_ConstantsEnums.PollNode_or_GetLevel.Get_Level 'Use GetLevel #
                Return ZW_ConstantsEnums.PollNode_or_GetLevel.Poll_Node
        End Select

        ' Every other manufacturer gets no action when a NIF arrives.
        Return ZW_ConstantsEnums.PollNode_or_GetLevel.Do_Nothing
    End Function

    ''' <summary>
    ''' Find additional devices associated with the one passed in via HomeSeer Associated Devices.
    ''' NOTE: Some plug-ins may manipulate (not all) the associated devices values on the fly so we need to check dynamically for associated devices.
    ''' </summary>
    ''' <param name="NodeID">Original deviceis primary Node ID but for Paired devices this may be different</param>
    ''' <param name="GotDV">Original device - not the same device necessarily, if work is on associated device/node not the primary in this case.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function Find_Associated_Devices_Device(ByVal NodeID As Byte, ByRef GotDV As clsZWaveDevice) As clsZWaveDevice()
        ' The result always starts with GotDV. Associated references that DM cannot resolve are
        ' skipped. Nothing is returned only for a Nothing GotDV.
        If GotDV Is Nothing Then Return Nothing   'Invalid Node

        Dim t As clsZWaveDevice = Nothing
        Dim L As New List(Of clsZWaveDevice)
        L.Add(GotDV)

        If GotDV.HSDV Is Nothing Then
            Return L.ToArray
        End If
        If GotDV.HSDV.AssociatedDevices(hs) Is Nothing Then
            Return L.ToArray
        End If
        If GotDV.HSDV.AssociatedDevices_Count(hs) < 1 Then
            Return L.ToArray
        End If

        For Each j As Integer In GotDV.HSDV.AssociatedDevices(hs)
            t = Nothing
            Try
                t = DM.Device_Get(j)
            Catch
                t = Nothing
            End Try
            If t IsNot Nothing Then L.Add(t)
        Next
        Return L.ToArray
    End Function 'Find_Associated_Devices_Device

    ''' <summary>
    ''' Checks whether the device is a child and if so if it's the child of the parent device and if so gets that parent ptr.
    ''' Then processes the parent condition to get any associated devices that also assigned to the parent (i.e. listed for the parent too)
    ''' Then, gets the other children and adds to the list - for the AGI Child's parent defined Lifeline child target device(s).
    ''' Example: Change the parent, which changes a lifeline child, which is an AGI child associated to the parent's lifeline group.
    ''' </summary>
    ''' <param name="GotDV">Current device regardless of being parent or child (non-AGI most likely)</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function Find_Associated_Children(ByRef GotDV As clsZWaveDevice) As clsZWaveDevice()
        If GotDV Is Nothing Then Return Nothing   'Invalid Node

        Dim t As clsZWaveDevice = Nothing
        Dim L As New List(Of clsZWaveDevice)
        Dim Par As clsZWaveDevice = Nothing
        ' A parent is used as it is, and a child is resolved to its parent. No parent gives
        ' Nothing.
        If GotDV.PARENT Then Par = GotDV Else Par = GotDV.GetParent
        If Par Is Nothing Then
            Return Nothing
        End If

        ' A parent with no HomeSeer device or no associated devices gives an empty array, not
        ' Nothing.
        If Par.HSDV Is Nothing Then
            Return L.ToArray
        End If
        If Par.HSDV.AssociatedDevices(hs) Is Nothing Then
            Return L.ToArray
        End If
        If Par.HSDV.AssociatedDevices_Count(hs) < 1 Then
            Return L.ToArray
        End If

        For Each j As Integer In Par.HSDV.AssociatedDevices(hs)
            If j = Par.dvRef Then Continue For     'Already did parent
            t = Nothing
            Try
                t = DM.Device_Get(j)
            Catch
                t = Nothing
            End Try
            If t IsNot Nothing Then L.Add(t)
        Next
        Return L.ToArray
    End Function 'Find_Associated_Children

    ''' <summary>
    ''' Find the devices on the network that have the Node ID specified.
    ''' </summary>
    ''' <param name="NodeID">Node ID</param>
    ''' <param name="Net">Network Reference</param>
    ''' <returns>Array of devices with that Node ID on this network, or Nothing if none.</returns>
    ''' <remarks></remarks>
    Friend Function Find_Associated_Devices_Net(ByVal NodeID As Byte,
                                                ByRef Net As clsZWNetwork_V3dot0
                                                ) As clsZWaveDevice()
        If Net Is Nothing Then Return Nothing   'Invalid Network
        If InvalidNode(NodeID) Then Return Nothing   'Invalid Node

        Dim tAssoc As clsZWaveDevice = Nothing
        Dim returnAr As New List(Of clsZWaveDevice)

        Dim Devs As List(Of clsZWaveDevice) = Net.MyDevices
        If Devs Is Nothing Then Return Nothing
        If Devs.Count < 1 Then Return Nothing               'No devices on this network

        For Each tAssoc In Devs             'Check all devices attached to this net
            If tAssoc Is Nothing Then Continue For
            ' Both HomeID and Node_ID must match, so one node can yield several devices. No match
            ' gives Nothing, not an empty array.
            If tAssoc.HomeID = Net.HomeID AndAlso tAssoc.Node_ID = NodeID Then
                returnAr.Add(tAssoc)
            End If
        Next
        If returnAr.Count > 0 Then
            Return returnAr.ToArray
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Process Data into a value based on data size specifier. Probably would work as is for Big-Endian machines but never checked them so I don't know.
    ''' Right now the data bytes should end up in right order for result output no matter the data size on little-endian machines (and probably big too).
    ''' </summary>
    ''' <param name="DataIn">Source Array of Data</param>
    ''' <param name="Size">Size of Data</param>
    ''' <param name="Result">Final Value Result</param>
    ''' <returns>True = Successful, False = Failed</returns>
    ''' <remarks></remarks>
    Friend Function ZWave_Bytes_to_Value(ByRef DataIn() As Byte, ByVal Size As Short, ByRef Result As Double) As Boolean
        ' Multi-byte Z-Wave values arrive most significant byte first. Size 1 gives an unsigned
        ' value from 0 to 255. Sizes 2 and 4 give signed values. Any other Size falls back to the
        ' length of DataIn to choose the width.
        If DataIn Is Nothing Then Return False
        If DataIn.Length < 1 Then Return False

        ' A Size larger than the data fails. A smaller positive Size uses only the first Size
        ' bytes, so a 5-byte array with Size 2 reads bytes 0 and 1 only.
        If Size > 0 And Size > DataIn.Length Then
            LogWarning("In converting Z-Wave data bytes to a value, Size is reported as " & Size.ToString & ", but length is " & DataIn.Length.ToString & " and is=" & ZWaveAPI.Debug_Frame(DataIn), Nothing, "")
            Return False
        ElseIf Size < 1 Then        'Determine size based on bytes
            LogDebug("In converting Z-Wave data bytes to a value, Size is reported as " & Size.ToString & ", actual length is " & DataIn.Length.ToString & " and is=" & ZWaveAPI.Debug_Frame(DataIn), Nothing, "")
        End If

        Try
            Dim Value As Byte
            Select Case Size
                Case 1
                    'Accepts 8 bits of data and returns the counterpart Unsigned Byte equivalent from the LSB of the Z-Wave data
                    Value = DataIn(0)
                    Result = Convert.ToDouble(Value)
                Case 2
                    Dim tByte(1) As Byte
                    Array.Copy(DataIn, 0, tByte, 0, 2)
                    ' BitConverter reads bytes in machine order, so the big-endian pair is
                    ' reversed first. Example: {&HFF, &H38} becomes {&H38, &HFF}, which reads as
                    ' -200 on a little-endian machine.
                    Array.Reverse(tByte)
                    Result = Convert.ToDouble(BitConverter.ToInt16(tByte, 0))
                Case 4
                    Dim tByte(3) As Byte
                    Array.Copy(DataIn, 0, tByte, 0, 4)
                    Array.Reverse(tByte)
                    Result = Convert.ToDouble(BitConverter.ToInt32(tByte, 0))
                Case Else
                    Select Case DataIn.Length
                        Case 1
                            'Accepts 8 bits of data and returns the counterpart Signed Byte equivalent from the LSB of the Z-Wave data
                            Dim s As SByte
                            ' With no size given, a single byte goes through CSByte, not through
                            ' the unsigned path used for Size 1.
                            s = CSByte(CInt(DataIn(0)) - If(DataIn(0) > 127, 256, 0))
                            Result = Convert.ToDouble(s)
                        Case 2
                            Dim tByte(1) As Byte
                            Array.Copy(DataIn, 0, tByte, 0, 2)
                            Array.Reverse(tByte)
                            Result = Convert.ToDouble(BitConverter.ToInt16(tByte, 0))
                        Case 4
                            Dim tByte(3) As Byte
                            Array.Copy(DataIn, 0, tByte, 0, 4)
                            Array.Reverse(tByte)
                            Result = Convert.ToDouble(BitConverter.ToInt32(tByte, 0))
                        Case Else
                            Return False
                    End Select
            End Select

        Catch ex As Exception
            LogDebug("ERROR in ZWave_Bytes_to_Value: " & ex.Message, Nothing, "")
            LogWarning("An exception converting Z-Wave data into a value was handled - Z-Wave data (e.g. temperature, watts, etc.) for a node may be incorrect.", Nothing, "")
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Gets a dvRef's Values ID Node (for HomeSeer PlugIn Command #'s used to build Z-Wave Node # for PlugInCommand InterfaceCommands
    ''' </summary>
    ''' <param name="dvRef">The related HomeSeer device (Z-Wave Channel)</param>
    ''' <returns>The Z-Wave Node for this device or 0 if not found.</returns>
    ''' <remarks></remarks>
    Friend Function GetNode(ByVal dvRef As Integer) As Byte
        Try
            Dim zd As clsZWaveDevice = Nothing
            Try
                zd = DM.Device_Get(CInt(dvRef.ToString))
            Catch
                zd = Nothing
            End Try
            ' Zero means not found. It fails ValidNode, so callers can test the result with that.
            If zd Is Nothing Then Return 0
            Return zd.Node_ID
        Catch
            Return 0
        End Try
    End Function

End Module

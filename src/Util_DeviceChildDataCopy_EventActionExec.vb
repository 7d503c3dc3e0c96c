' Helpers for the Z-Wave plug-in. They map multilevel sensor types to labels, merge a parent
' node's details and command-class data into a child device, build readable lists of a node's
' command classes, drain the Z-Wave event action queue on a background loop, read embedded ASCII
' resources, split strings and build event and device names for logging. DeviceChildDataCopy uses
' Get_Multilevel_Sensor_Type_String to describe sensor children. EventActionExec_Proc shares
' zwEventActionQ and AREV_ZWEA with whatever code fills the queue, and it uses EventName for its
' log text.
Imports System.Threading
Imports HomeSeerAPI
Imports Scheduler
Imports Zensys.ZWave
Imports ZWaveLib

Partial Module Util


    ''' <summary>
    ''' Maps a multilevel sensor enum value to a display label by a plain Select Case. Any value
    ''' without a case, including integers cast from ccs_Type that match no member, falls to
    ''' "Unknown Type".
    ''' </summary>
    Friend Function Get_Multilevel_Sensor_Type_String(ByVal ST As ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type) As String

        Select Case ST
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Acceleration_X_Axis
                Return "Acceleration X-Axis"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Acceleration_Y_Axis
                Return "Acceleration Y-Axis"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Acceleration_Z_Axis
                Return "Acceleration Z-Axis"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Air_Flow
                Return "Air Flow"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Air_Temperature
                ' Air temperature is labelled plainly "Temperature", not "Air Temperature", unlike
                ' Water_Temperature and Soil_Temperature.
                Return "Temperature"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Atmospheric_Pressure
                Return "Atmospheric Pressure"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Barometric_Pressure
                Return "Barometric Pressure"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Basic_Metabolic_Rate
                Return "Basic Metabolic Rate"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Blood_Pressure
                Return "Blood Pressure"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Body_Mass_Index
                Return "Body Mass Index"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Bone_Mass
                Return "Bone Mass"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Carbon_Monoxide_CO_Level
                Return "Carbon Monoxide CO Level"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.CO2_Level
                Return "Carbon Dioxide CO2 Level"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Current
                Return "Current"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Dew_Point
                Return "Dew Point"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Direction
                Return "Direction"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Distance
                Return "Distance"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Electrical_Conductivity
                Return "Electrical Conductivity"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Electrical_Resistivity
                Return "Electrical Resistivity"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Fat_Mass
                Return "Fat Mass"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Formaldehyde_CH2O_Level
                Return "Formaldehyde CH2O Level"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.General_Purpose
                Return "General Purpose"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Heart_Rate
                Return "Heart Rate"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Loudness
                Return "Loudness"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Luminance
                Return "Luminance"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Methane_Density_CH4
                Return "Methane Density CH4"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Moisture
                Return "Moisture"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Muscle_Mass
                Return "Muscle Mass"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Particulate_Matter_2_5
                ' The 2.5 qualifier from the enum name is dropped from the label.
                Return "Particulate Matter"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Power
                Return "Power"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Radon_Concentration
                Return "Radon Concentration"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Rain_Rate
                Return "Rain Rate"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Relative_Humidity
                Return "Relative Humidity"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Rotation
                Return "Rotation"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Seismic_Intensity
                Return "Seismic Intensity"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Seismic_Magnitude
                Return "Seismic Magnitude"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Smoke_Density
                Return "Smoke Density"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Soil_Humidity
                Return "Soil Humidity"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Soil_Reactivity
                Return "Soil Reactivity"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Soil_Salinity
                Return "Soil Salinity"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Soil_Temperature
                Return "Soil Temperature"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Solar_Radiation
                Return "Solar Radiation"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Tank_Capacity
                Return "Tank Capacity"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Tide_Level
                Return "Tide Level"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Total_Body_Water
                Return "Total Body Water"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Ultraviolet
                Return "Ultraviolet"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Velocity
                Return "Velocity"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Volatile_Organic_Compound
                Return "Volatile Organic Compound"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Voltage
                Return "Voltage"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Water_Temperature
                Return "Water Temperature"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Weight
                Return "Weight"
            Case Else
                Return "Unknown Type"
        End Select

    End Function


    ''' <summary>
    ''' Merges data into zdChild from two sources: CD supplies node-level facts and CI supplies
    ''' command-class facts. Most fields are filled only when the child's value is empty or zero, so
    ''' data the child already has survives. Location, name, associations, meter support, user code
    ''' count and ZWPlusInfo overwrite the child whenever the source holds usable data. CD itself is
    ''' not null-checked, so a null CD raises an exception that the outer Catch logs.
    ''' </summary>
    Friend Sub DeviceChildDataCopy(ByRef CD As clsDevicesInfo, ByRef CI As clsZWaveDataV3dot0, ByRef zdChild As clsZWaveDevice, Optional ClassTypeName As String = "")

        If CI Is Nothing Then Exit Sub
        If zdChild Is Nothing Then Exit Sub

        Try

            ' A null ClassTypeName is normalized first so the Trim call on the next line cannot
            ' throw.
            If ClassTypeName Is Nothing Then ClassTypeName = ""
            If String.IsNullOrEmpty(ClassTypeName.Trim) Then ClassTypeName = CleanZWCommandClass(CI.CommandClass)

            ' Nulls are turned into empty strings so the Trim calls in the merges below cannot
            ' throw.
            If zdChild.ZWRoot.Node_Location_Retrieved Is Nothing Then zdChild.ZWRoot.Node_Location_Retrieved = ""
            If zdChild.ZWRoot.Node_Name_Retrieved Is Nothing Then zdChild.ZWRoot.Node_Name_Retrieved = ""
            If CD.Node_Location_Retrieved Is Nothing Then CD.Node_Location_Retrieved = ""
            If CD.Node_Name_Retrieved Is Nothing Then CD.Node_Name_Retrieved = ""

            ' Both branches take CD's value, so the child keeps its own only when CD's is blank.
            ' For example, child "Kitchen" with CD "" stays "Kitchen", and child "Kitchen" with CD
            ' "Hall" becomes "Hall".
            If String.IsNullOrEmpty(zdChild.ZWRoot.Node_Location_Retrieved.Trim) Then
                zdChild.ZWRoot.Node_Location_Retrieved = CD.Node_Location_Retrieved
            ElseIf Not String.IsNullOrEmpty(CD.Node_Location_Retrieved.Trim) Then
                zdChild.ZWRoot.Node_Location_Retrieved = CD.Node_Location_Retrieved
            End If

            If String.IsNullOrEmpty(zdChild.ZWRoot.Node_Name_Retrieved.Trim) Then
                zdChild.ZWRoot.Node_Name_Retrieved = CD.Node_Name_Retrieved
            ElseIf Not String.IsNullOrEmpty(CD.Node_Name_Retrieved.Trim) Then
                zdChild.ZWRoot.Node_Name_Retrieved = CD.Node_Name_Retrieved
            End If

            ' Associations move to the child only when the parent has group limits, a positive
            ' reported group count and a non-empty group list, so an unqueried parent never blanks
            ' the child's associations.
            If CD.Got_Assoc_Group_Limits Then

                If CD.Associations.Num_Ass_Groups_Reported > 0 Then

                    If CD.Associations.AssGroupList IsNot Nothing Then

                        If CD.Associations.AssGroupList.Count > 0 Then

                            Try
                                ' A failure here is swallowed so the rest of the merge still runs.
                                zdChild.ZWRoot.Associations = CD.Associations
                            Catch ex As Exception

                            End Try

                        End If

                    End If

                End If

            End If

            ' The version is filled only when the child has none (0) and CI has one.
            If zdChild.ZWData.CommandClass_Version = 0 Then

                If CI.CommandClass_Version > 0 Then

                    zdChild.ZWData.CommandClass_Version = CI.CommandClass_Version

                    Try

                        ' The network-wide version for this node and class is only raised, never
                        ' lowered. For example, a stored 2 with CI 3 becomes 3, but a stored 4
                        ' with CI 3 stays 4. Errors here are swallowed.
                        If CI.CommandClass_Version > zdChild.API.MyNetwork.CCVersion(zdChild.Node_ID, CI.CommandClass) Then
                            zdChild.API.MyNetwork.CCVersion(zdChild.Node_ID, CI.CommandClass) = CI.CommandClass_Version
                        End If

                    Catch ex As Exception

                    End Try

                End If

            End If

            ' The three manufacturer fields are copied together, keyed on the ID alone, so product
            ' ID and type always come from the same source as the ID.
            If zdChild.ZWRoot.Manufacturer_ID = 0 Then

                If CD.Manufacturer_ID > 0 Then
                    zdChild.ZWRoot.Manufacturer_ID = CD.Manufacturer_ID
                    zdChild.ZWRoot.Manufacturer_Prod_ID = CD.Manufacturer_Prod_ID
                    zdChild.ZWRoot.Manufacturer_Prod_Type = CD.Manufacturer_Prod_Type
                End If

            End If

            ' Version info is copied only when the child has no Z-Wave version (0.0) and the
            ' parent has one.
            If zdChild.ZWRoot.Node_Version_Info._ZWave = 0.0! And Not CD.Node_Version_Info._ZWave = 0.0! Then
                zdChild.ZWRoot.Node_Version_Info.CopyFrom(CD.Node_Version_Info)
            End If

            If zdChild.ZWRoot.Node_Version_Info._ZWave = 0.0! And Not CD.Node_Version_Info._ZWave = 0.0! Then
                zdChild.ZWRoot.Node_Version_Info.CopyFrom(CD.Node_Version_Info)
            End If

            ' Uses a non-short-circuit Or. The child's meter support is replaced when it has none
            ' or when CI has one, so a null from CI never clears an existing child object.
            If zdChild.ZWData.Meter_Support_Obj Is Nothing Or CI.Meter_Support_Obj IsNot Nothing Then
                zdChild.ZWData.Meter_Support_Obj = CI.Meter_Support_Obj ' may be null, thats OK
            End If

            ' Precedence for Support_UShort: an empty child takes CI's value as is, even null.
            ' Otherwise a non-empty CI array wins, then a non-empty CD array, else the child keeps
            ' its own. For example, child [x], CI empty and CD [y] gives [y].
            If zdChild.ZWData.Support_UShort Is Nothing Then
                zdChild.ZWData.Support_UShort = CI.Support_UShort ' may be null, thats OK
            ElseIf CI.Support_UShort IsNot Nothing Then
                If CI.Support_UShort.Length > 0 Then
                    zdChild.ZWData.Support_UShort = CI.Support_UShort
                Else
                    If CD.Support_UShort IsNot Nothing Then
                        If CD.Support_UShort.Length > 0 Then zdChild.ZWData.Support_UShort = CD.Support_UShort
                    End If
                End If
            ElseIf CD.Support_UShort IsNot Nothing Then
                If CD.Support_UShort.Length > 0 Then zdChild.ZWData.Support_UShort = CD.Support_UShort
            End If

            ' A negative max record count marks it as unset. User_Codes_Count is overwritten only
            ' by a positive count.
            If zdChild.ZWData.Door_Lock_Logging_Max_Records < 0 Then zdChild.ZWData.Door_Lock_Logging_Max_Records = CI.Door_Lock_Logging_Max_Records
            If CI.User_Codes_Count > 0 Then zdChild.ZWData.User_Codes_Count = CI.User_Codes_Count

            ' The parent's wake-up data replaces the child's when the child's is invalid or has
            ' both minimum and maximum at zero.
            If Not zdChild.ZWRoot.WakeUp_Support.ValidData OrElse
                (zdChild.ZWRoot.WakeUp_Support.Minimum_Time = 0 And zdChild.ZWRoot.WakeUp_Support.Maximum_Time = 0) Then
                zdChild.ZWRoot.WakeUp_Support = CD.WakeUp_Support
            End If

            ' ZWPlusInfo is taken only when the parent marks it as populated and valid.
            If CD.ZWPlusInfo.Populated_Valid Then zdChild.ZWRoot.ZWPlusInfo = CD.ZWPlusInfo

            ' Type, subtype and scale are each filled independently, only when the child's is 0
            ' and CI's is positive.
            If zdChild.ZWData.ccs_Type = 0 And CI.ccs_Type > 0 Then
                zdChild.ZWData.ccs_Type = CI.ccs_Type
            End If

            If zdChild.ZWData.ccs_SubType = 0 And CI.ccs_SubType > 0 Then
                zdChild.ZWData.ccs_SubType = CI.ccs_SubType
            End If

            If zdChild.ZWData.ccs_Scale = 0 And CI.ccs_Scale > 0 Then
                zdChild.ZWData.ccs_Scale = CI.ccs_Scale
            End If

            ' ScaleSet is only ever raised here, never cleared.
            If CI.ScaleSet Then
                zdChild.ZWData.ScaleSet = True
            End If


            ' A device type is built only for a child that has a HomeSeer device and no type or
            ' No_API. An existing type is never replaced.
            If zdChild.HSDV IsNot Nothing Then
                If zdChild.DeviceType Is Nothing OrElse zdChild.DeviceType.Device_API = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.No_API Then
                    ' not set, SHOULD be set here
                    Dim dtiAPI As New DeviceTypeInfo_m.DeviceTypeInfo()
                    ' Defaults: the Plug_In API, type 0 and the numeric command class as subtype.
                    ' The cases below override these for thermostat classes and multilevel
                    ' sensors.
                    dtiAPI.Device_API = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Plug_In
                    dtiAPI.Device_Type = 0 ' Z_NA ' set it to a default
                    dtiAPI.Device_SubType = Convert.ToInt32(CI.CommandClass)

                    Select Case CI.CommandClass

                        Case CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_FAN_MODE

                            dtiAPI.Device_API = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Thermostat
                            dtiAPI.Device_Type = 4 ' Z_Thermostat_Fan_Mode
                            dtiAPI.Device_SubType = 0
                            dtiAPI.Device_SubType_Description = "Fan Mode"

                        Case CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_FAN_STATE

                            dtiAPI.Device_API = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Thermostat
                            dtiAPI.Device_Type = 5 ' Z_Thermostat_Fan_State
                            dtiAPI.Device_SubType = 0
                            dtiAPI.Device_SubType_Description = "Fan Status"

                        Case CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_MODE

                            dtiAPI.Device_API = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Thermostat
                            dtiAPI.Device_Type = 3 ' Z_Thermostat_Mode
                            dtiAPI.Device_SubType = 0
                            dtiAPI.Device_SubType_Description = "Mode"

                        Case CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_OPERATING_STATE

                            dtiAPI.Device_API = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Thermostat
                            dtiAPI.Device_Type = 1 ' Z_Thermostat_Operating_State
                            dtiAPI.Device_SubType = 0
                            dtiAPI.Device_SubType_Description = "Operating State"

                        Case CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_SETBACK

                            dtiAPI.Device_API = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Thermostat
                            dtiAPI.Device_Type = 11 ' Z_Thermostat_Setback
                            dtiAPI.Device_SubType = 0
                            dtiAPI.Device_SubType_Description = "Setback"

                        Case CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_SETPOINT

                            dtiAPI.Device_API = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Thermostat
                            dtiAPI.Device_Type = 6 ' Z_Thermostat_Setpoint
                            dtiAPI.Device_SubType = CI.ccs_Type
                            ' The description is the enum member name with underscores turned into
                            ' spaces. If it starts with "v" in either case, its first three
                            ' characters are cut off. An undefined ccs_Type yields the number's
                            ' digits instead of a name.
                            Dim ts As ZW_ConstantsEnums.ZW_Thermostat_Setpoint_Set_Type = CType(CI.ccs_Type, ZW_ConstantsEnums.ZW_Thermostat_Setpoint_Set_Type)
                            Dim es As String = ts.ToString
                            es = Replace(es, "_", " ")
                            If es.ToLower.StartsWith("v") Then es = es.Substring(3)
                            dtiAPI.Device_SubType_Description = es

                        Case CommandClasses.Types.COMMAND_CLASS_SENSOR_MULTILEVEL

                            ' On a thermostat node a sensor becomes Thermostat type 2. Elsewhere
                            ' it keeps the Plug_In API with type 0. Both use the sensor type as
                            ' subtype and label.
                            If zdChild.ZWRoot.Node_Type = GenericDevices.Types.Thermostat Then
                                dtiAPI.Device_API = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Thermostat
                                dtiAPI.Device_Type = 2 ' Z_Thermostat_Multilevel_Sensor
                                dtiAPI.Device_SubType = CI.ccs_Type
                                dtiAPI.Device_SubType_Description = Get_Multilevel_Sensor_Type_String(CType(CI.ccs_Type, ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type))
                            Else
                                dtiAPI.Device_Type = 0 ' Z_NA
                                dtiAPI.Device_SubType = CI.ccs_Type
                                dtiAPI.Device_SubType_Description = Get_Multilevel_Sensor_Type_String(CType(CI.ccs_Type, ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type))
                            End If

                        ' These two classes match but set nothing, so they keep the Plug_In
                        ' defaults.
                        Case CommandClasses.Types.COMMAND_CLASS_PREPAYMENT_ENCAPSULATION

                        Case CommandClasses.Types.COMMAND_CLASS_CLIMATE_CONTROL_SCHEDULE

                    End Select

                    ' The built type is written back through the HomeSeer interface in hs.
                    zdChild.HSDV.DeviceType_Set(hs) = dtiAPI

                End If
            End If

        Catch ex As Exception
            ' Any exception ends the merge early and is only logged, so the child can be left
            ' partly updated.
            LogError("Error, exception processing child data copy () = " & ex.Message)
        End Try

    End Sub


    ''' <summary>
    ''' Marks a device as parent root. Interface_Set runs first, then the relationship is set, then
    ''' Address_Set runs. A null device is ignored.
    ''' </summary>
    Friend Sub DeviceParentDataSet(ByRef zd As clsZWaveDevice)
        If zd Is Nothing Then Exit Sub
        zd.Interface_Set()
        zd.ZWData.Relationship = Enums.eRelationship.Parent_Root
        zd.Address_Set()
    End Sub


    ''' <summary>
    ''' Wraps the HomeSeer call and swallows every exception, so a bad reference does not reach the
    ''' caller.
    ''' </summary>
    Friend Sub DeviceVSP_ClearAll(ByVal dvRef As Integer)
        Try
            hs.DeviceVSP_ClearAll(dvRef, True)
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Same wrapper pattern as DeviceVSP_ClearAll: the HomeSeer call with all exceptions swallowed.
    ''' </summary>
    Friend Sub DeviceVGP_ClearAll(ByVal dvRef As Integer)
        Try
            hs.DeviceVGP_ClearAll(dvRef, True)
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Fills four ByRef strings with readable command class lists for the node from its network's
    ''' tables. A null device or unknown network gives four empty strings. The secure lists are
    ''' assigned only when the node reports the Security class; otherwise SuppSec and ControlSec
    ''' keep whatever the caller passed in.
    ''' </summary>
    Friend Sub ZWave_WhoAmI_Classes(ByRef zd As clsZWaveDevice, ByRef Support As String, ByRef SuppSec As String, ByRef Control As String, ByRef ControlSec As String)
        Dim i As Integer
        If zd Is Nothing Then
            Support = ""
            SuppSec = ""
            Control = ""
            ControlSec = ""
            Exit Sub
        End If
        Dim net As clsZWNetwork_V3dot0 = DM.Network_Get_30(zd.HomeID)
        If net Is Nothing Then
            Support = ""
            SuppSec = ""
            Control = ""
            ControlSec = ""
            Exit Sub
        End If
        Support = ""
        If net.Classes_Supported(zd.Node_ID) IsNot Nothing Then
            If net.Classes_Supported(zd.Node_ID).Length > 0 Then
                ' Each class enum name is joined with bare commas, then cleaned below. For
                ' example, COMMAND_CLASS_SWITCH_BINARY and COMMAND_CLASS_BASIC become "SWITCH
                ' BINARY, BASIC".
                For i = 0 To net.Classes_Supported(zd.Node_ID).Length - 1
                    If StringIsNullOrEmpty(Support) Then
                        Support = net.Classes_Supported(zd.Node_ID)(i).ToString
                    Else
                        Support &= "," & net.Classes_Supported(zd.Node_ID)(i).ToString
                    End If
                Next
            End If
        End If
        If Support Is Nothing Then Support = ""
        If Not String.IsNullOrEmpty(Support) Then
            ' Order matters: underscores become spaces before commas get their trailing space, so
            ' the separators end up as a single ", ".
            Support = Replace(Support, "COMMAND_CLASS_", "")
            Support = Replace(Support, "_", " ")
            Support = Replace(Support, ",", ", ")
        End If
        Control = ""
        If net.Classes_Controlled(zd.Node_ID) IsNot Nothing Then
            If net.Classes_Controlled(zd.Node_ID).Length > 0 Then
                For i = 0 To net.Classes_Controlled(zd.Node_ID).Length - 1
                    If StringIsNullOrEmpty(Control) Then
                        Control = net.Classes_Controlled(zd.Node_ID)(i).ToString
                    Else
                        Control &= "," & net.Classes_Controlled(zd.Node_ID)(i).ToString
                    End If
                Next
            End If
        End If
        If Control Is Nothing Then Control = ""
        If Not String.IsNullOrEmpty(Control) Then
            Control = Replace(Control, "COMMAND_CLASS_", "")
            Control = Replace(Control, "_", " ")
            Control = Replace(Control, ",", ", ")
        End If
        Try
            If zd.ZWRoot.CheckClass(CommandClasses.Types.COMMAND_CLASS_SECURITY) Then
                SuppSec = ""
                If net.Classes_Supported_Secure(zd.Node_ID) IsNot Nothing Then
                    If net.Classes_Supported_Secure(zd.Node_ID).Length > 0 Then
                        For i = 0 To net.Classes_Supported_Secure(zd.Node_ID).Length - 1
                            If StringIsNullOrEmpty(SuppSec) Then
                                SuppSec = net.Classes_Supported_Secure(zd.Node_ID)(i).ToString
                            Else
                                SuppSec &= "," & net.Classes_Supported_Secure(zd.Node_ID)(i).ToString
                            End If
                        Next
                    End If
                End If
                If SuppSec Is Nothing Then SuppSec = ""
                If Not String.IsNullOrEmpty(SuppSec) Then
                    SuppSec = Replace(SuppSec, "COMMAND_CLASS_", "")
                    SuppSec = Replace(SuppSec, "_", " ")
                    SuppSec = Replace(SuppSec, ",", ", ")
                End If
                ControlSec = ""
                If net.Classes_Controlled_Secure(zd.Node_ID) IsNot Nothing Then
                    If net.Classes_Controlled_Secure(zd.Node_ID).Length > 0 Then
                        For i = 0 To net.Classes_Controlled_Secure(zd.Node_ID).Length - 1
                            If StringIsNullOrEmpty(ControlSec) Then
                                ControlSec = net.Classes_Controlled_Secure(zd.Node_ID)(i).ToString
                            Else
                                ControlSec &= "," & net.Classes_Controlled_Secure(zd.Node_ID)(i).ToString
                            End If
                        Next
                    End If
                End If
                If ControlSec Is Nothing Then ControlSec = ""
                If Not String.IsNullOrEmpty(ControlSec) Then
                    ControlSec = Replace(ControlSec, "COMMAND_CLASS_", "")
                    ControlSec = Replace(ControlSec, "_", " ")
                    ControlSec = Replace(ControlSec, ",", ", ")
                End If
            End If
        Catch ex As Exception
            ' An exception while building the secure lists is reported through SuppSec as text
            ' instead of being thrown.
            SuppSec = "(ERROR " & ex.Message & ")"
        End Try
    End Sub

    ''' <summary>
    ''' Runs an endless loop, handling one queued Z-Wave event action per pass. A false Handle_Real
    ''' result is logged as a warning. An exception from one action is logged and the loop goes on.
    ''' The loop ends quietly on ThreadAbortException, which is how its thread is stopped. Any other
    ''' exception outside the per-item Try is logged and also ends the loop.
    ''' </summary>
    Friend Sub EventActionExec_Proc()
        Dim ea As EvACT_ZWAVE
        Try
            Do While True

                If zwEventActionQ IsNot Nothing Then
                    If zwEventActionQ.Count > 0 Then
                        LogDebug("Handling Event Action")

                        ea = Nothing
                        ea = CType(zwEventActionQ.Dequeue, EvACT_ZWAVE)

                        If ea IsNot Nothing Then
                            Try
                                If Not ea.Handle_Real Then
                                    LogDebug("A Z-Wave action in the event " & EventName(ea.evRef) & " returned FALSE")
                                    LogWarning("A Z-Wave action in the event " & EventName(ea.evRef) & " returned an incomplete (failed) result.")
                                End If
                            Catch ex As Exception
                                LogDebug("Exception executing Z-Wave Event Action for " & EventName(ea.evRef) & ": " & ex.Message)
                            End Try
                        End If

                    End If
                End If

                ' Pumps pending Windows messages on each pass.
                Application.DoEvents()

                ' Reset comes before the second count check. An item queued and signalled between
                ' the first check and Reset is then still seen, instead of waiting out the full
                ' timeout. The 5000 ms wait bounds the delay of any missed signal, so the queue is
                ' rechecked at least every five seconds.
                If zwEventActionQ Is Nothing OrElse zwEventActionQ.Count = 0 Then
                    AREV_ZWEA.Reset()
                    If zwEventActionQ Is Nothing OrElse zwEventActionQ.Count = 0 Then AREV_ZWEA.WaitOne(5000, True)
                End If

            Loop

        Catch ex As Threading.ThreadAbortException
            Return
        Catch ex As Exception
            LogError("Exception in EventActionExec for Z-Wave: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the data of an ascii file - does not work with unicode/utf-8
    ''' </summary>
    Friend Function GetASCIIResourceToString(ByVal resname As String, ByRef Data As String) As Boolean

        Data = ""

        Dim assembly As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()

        Dim stream As IO.Stream
        Try
            stream = assembly.GetManifestResourceStream("ZUpdate." & resname)
        Catch ex As Exception
            LogError("Error Creating resource file stream for " & resname & ", Error returned is " & ex.Message)
            Return False
        End Try

        If stream Is Nothing Then
            LogError("Error Creating resource file stream for " & resname & ", the resource was not found.")
            Return False
        End If

        ' The array has one more byte than the stream length, since VB bounds are inclusive. Only
        ' the bytesRed bytes actually read are decoded.
        Dim bytearray(CInt(stream.Length)) As Byte

        Dim bytesRed As Integer
        Try
            bytesRed = stream.Read(bytearray, 0, CInt(stream.Length))
        Catch ex As Exception
            LogError("Error Reading resource stream from " & resname & ", Error returned is " & ex.Message)
            Return False
        End Try

        Try
            ' .NET ASCII decoding turns each byte above 127 into "?", which is why non-ASCII text
            ' does not survive.
            Data = Data & System.Text.Encoding.ASCII.GetString(bytearray, 0, bytesRed)
        Catch ex As Exception
            LogError("Error Writing bytes from stream resource " & resname & ", Error returned is " & ex.Message)
            Return False
        End Try

        Try
            stream.Close()
        Catch ex As Exception

        End Try

        Return True

    End Function

    ''' <summary>
    ''' Returns the index-th field of st, counting from 1, where fields are separated by sep. For
    ''' example, with "a,b,c" and ",", index 2 gives "b": the first comma at 2 moves index1 to 3,
    ''' and the comma at 4 gives Mid(st, 3, 1). Index 3 gives "c" from the tail. Index 4 or more
    ''' gives "".
    ''' </summary>
    Friend Function MidString(ByVal st As String, index As Integer, ByVal sep As String) As String

        MidString = ""

        On Error Resume Next

        Dim index2 As Integer, index1 As Integer, count As Integer
        index1 = 1
        count = 1

        Do While True

            ' InStr is 1-based and returns 0 when sep does not occur at or after index1.
            index2 = InStr(index1, st, sep)

            If index2 <> 0 Then

                If count = index Then
                    Return Mid(st, index1, index2 - index1)
                Else
                    count += 1
                    ' Steps past the whole separator, so multi-character separators work.
                    index1 = index2 + Len(sep)
                End If

            Else

                If count = index Then
                    MidString = Mid(st, index1)
                Else
                    MidString = ""
                End If

                Return MidString

            End If

        Loop

    End Function


    Friend Sub RestoreSettings_Cooper()

    End Sub


    ''' <summary>
    ''' Returns an event's name for log text. A reference below 1, a missing hs or a HomeSeer error
    ''' gives a bracketed placeholder instead of throwing, so log calls such as those in
    ''' EventActionExec_Proc never fail on a bad evRef.
    ''' </summary>
    Friend Function EventName(ByVal evRef As Integer) As String

        If evRef < 1 Then
            Return "(Invalid evRef)"
        ElseIf hs Is Nothing Then
            Return "(No HomeSeer, evRef=" & evRef.ToString & ")"
        End If

        Try
            Return hs.EventName(evRef)
        Catch ex As Exception
            Return "(HomeSeer Error, evRef=" & evRef.ToString & ")"
        End Try

    End Function


    ''' <summary>
    ''' Builds "Location2 Location Name" straight from the device object, passing Nothing to its
    ''' accessors instead of hs. Blank parts are skipped and joined by single spaces. For example,
    ''' "Upstairs", " Kitchen " and "Lamp" give "Upstairs Kitchen Lamp". Location2 keeps its own
    ''' surrounding spaces when a later part follows it.
    ''' </summary>
    Friend Function DeviceNameNoHomeSeer(ByRef dv As Scheduler.Classes.DeviceClass) As String

        'NOT THREAD SAFE

        If dv Is Nothing Then Return "(Invalid Ref)"

        Dim s As String = ""
        Dim t As String = ""

        s = dv.Location2(Nothing)
        If s Is Nothing Then s = ""

        t = dv.Location(Nothing)
        If t Is Nothing Then t = ""

        If Not String.IsNullOrEmpty(t.Trim) Then
            If Not String.IsNullOrEmpty(s.Trim) Then
                s &= " " & t.Trim
            Else
                s = t.Trim
            End If
        End If

        t = dv.Name(Nothing)
        If t Is Nothing Then t = ""
        If Not String.IsNullOrEmpty(t.Trim) Then
            If Not String.IsNullOrEmpty(s.Trim) Then
                s &= " " & t.Trim
            Else
                s = t.Trim
            End If
        End If

        Return s

    End Function

End Module

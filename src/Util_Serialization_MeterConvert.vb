Option Explicit On
Imports System.Reflection
Imports System.Web.Script.Serialization
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.ComponentModel

Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.IO
Imports HomeSeerAPI
Imports ZW_ConstantsEnums
Imports ZWaveLib
Imports System.IO.Ports


Partial Module Util

#Region "ZWaveLib"
    ''' <summary>
    ''' Turns a wake-up queue item's type into the label shown for it. Any type not listed,
    ''' including new enum members added later, falls through to "(Unknown)". CI is passed ByRef but
    ''' is only read.
    ''' </summary>
    Friend Function Wakeup_Command_Name(ByRef CI As clsWakeUp_Queue_Item) As String
        Select Case CI.item_type
            Case enumWakeUp_Queue_Item_Types.ADD_RETURN_ROUTE
                Return "Add Return Route"
            Case enumWakeUp_Queue_Item_Types.ASSOCIATION_SET
                Return "Set Association"
            Case enumWakeUp_Queue_Item_Types.ASSOCIATION_SET_HOMESEER
                Return "Set Association to HomeSeer"
            Case enumWakeUp_Queue_Item_Types.CONFIG_COMMAND
                Return "Configuration Set"
            Case enumWakeUp_Queue_Item_Types.GENERIC_SEND_BYTES
                Return "Send Other Data"
            Case enumWakeUp_Queue_Item_Types.SET_BATTERY_THERMOSTAT_TEMP
                Return "Set Temperature"
            Case enumWakeUp_Queue_Item_Types.WAKEUP_INTERVAL
                Return "Set Wakeup Interval"
            Case enumWakeUp_Queue_Item_Types.FULL_SYNC
                Return "Perform Full Node Sync"
            Case Else
                Return "(Unknown)"
        End Select
    End Function

    ''' <summary>
    ''' Builds the string one character per byte, using Chr for each of the first count bytes. A
    ''' count of zero or less gives an empty string. A count larger than the array throws an
    ''' IndexOutOfRangeException, which is not caught here.
    ''' </summary>
    Friend Function ByteArrayToString(ByVal ByteArray() As Byte, ByVal count As Integer) As String
        Dim MyStr As New System.Text.StringBuilder
        Dim i As Integer
        For i = 0 To count - 1
            MyStr.Append(Chr(ByteArray(i)))
        Next
        Return MyStr.ToString
    End Function

    ''' <summary>
    ''' Converts every byte of the array, one Chr character each, by repeated concatenation. A
    ''' Nothing array throws when Length is read. Unlike ByteArrayToStringUpToNull, zero bytes are
    ''' kept as characters.
    ''' </summary>
    Friend Function ByteArrayToString(ByVal byte_arr() As Byte) As String
        Dim i As Integer
        Dim sstr As String = ""

        For i = 0 To byte_arr.Length - 1
            sstr = sstr & Chr(byte_arr(i))
        Next

        Return sstr
    End Function

    ''' <summary>
    ''' Parses base-16 text, so "1F" gives 31. Any parse failure or overflow returns 0, so a caller
    ''' cannot tell bad input from a real "0".
    ''' </summary>
    Friend Function HexToDec(ByRef sHex As String) As Integer
        Try
            HexToDec = System.Convert.ToInt32(sHex, 16)
            Return HexToDec
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Parses one byte of hex text, so "FF" gives 255. Nothing returns 0 before parsing. Text above
    ''' FF, such as "100", overflows; the overflow is caught and also gives 0.
    ''' </summary>
    Friend Function HexToByte(ByRef sHex As String) As Byte
        Try
            If sHex Is Nothing Then Return 0
            HexToByte = System.Convert.ToByte(sHex, 16)
            Return HexToByte
        Catch ex As Exception
            Return 0
        End Try
    End Function

#End Region

#Region "CAPI"
    ''' <summary>
    ''' Asks HomeSeer for every control of a device and returns them as a list, never Nothing. A
    ''' reference below 1, a Nothing array or an empty array each give an empty list. Nothing
    ''' entries inside the array are dropped, so callers can iterate without null checks.
    ''' </summary>
    Friend Function CAPIGetAllControls(ByVal dvRef As Integer, ByVal SingleRangeEntry As Boolean) As List(Of HomeSeerAPI.CAPI.CAPIControl)
        Dim all_control_arr() As HomeSeerAPI.CAPI.CAPIControl = Nothing
        Dim listConttrols As New List(Of HomeSeerAPI.CAPI.CAPIControl)

        If dvRef < 1 Then Return listConttrols

        all_control_arr = Globals.hs.CAPIGetControlEx(dvRef, SingleRangeEntry)
        If all_control_arr Is Nothing Then Return listConttrols
        If all_control_arr.Length < 1 Then Return listConttrols
        Dim list As New List(Of HomeSeerAPI.CAPI.CAPIControl)
        'build a list, bypassing invalid items
        For Each scc As HomeSeerAPI.CAPI.CAPIControl In all_control_arr
            If scc Is Nothing Then Continue For
            list.Add(scc)
        Next
        Return list
    End Function

    ''' <summary>
    ''' Forwards the label lookup to HomeSeer, with ExactCase and Contains choosing how Label is
    ''' matched. It returns Nothing when the HomeSeer interface is not yet set.
    ''' </summary>
    Friend Function CAPIGetControl(ByVal dvRef As Integer, ByVal SingleRangeEntry As Boolean, ByVal Label As String, ByVal ExactCase As Boolean, ByVal Contains As Boolean) As HomeSeerAPI.CAPI.CAPIControl
        If Globals.hs Is Nothing Then Return Nothing
        Return Globals.hs.CAPIGetSingleControl(dvRef, SingleRangeEntry, Label, ExactCase, Contains)
    End Function
#End Region

#Region "Serialization"
    ''' <summary>
    ''' Binary-serializes ObjIn into bteOut. bteOut is only assigned after Serialize succeeds, so on
    ''' failure the caller's array is left as it was and False is returned. A Nothing object returns
    ''' False without logging.
    ''' </summary>
    Public Function SerializeObject(ByRef ObjIn As Object, ByRef bteOut() As Byte) As Boolean
        If ObjIn Is Nothing Then Return False
        Dim MemoryStream As New MemoryStream
        Dim Binary As New BinaryFormatter
        Try
            Binary.Serialize(MemoryStream, ObjIn)
            ReDim bteOut(Convert.ToInt32(MemoryStream.Length - 1))
            ' ToArray returns a new array of exactly the stream's length and replaces the one
            ' allocated by ReDim.
            bteOut = MemoryStream.ToArray()
            Return True
        Catch ex As Exception
            LogError("Z-Wave Error: Serializing object " & ObjIn.ToString & " EX:" & ex.Message, Nothing, "")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Serializes like the byte overload, then writes each byte as two uppercase hex digits, so
    ''' bytes 0x0A,0xFF become "0AFF". The text is therefore always twice the byte count, which is
    ''' the layout the String overload of DeSerializeObject reads back. HexOut is only cleared after
    ''' serialization succeeds.
    ''' </summary>
    Friend Function SerializeObject(ByRef ObjIn As Object, ByRef HexOut As String) As Boolean
        If ObjIn Is Nothing Then Return False
        Dim MemoryStream As New MemoryStream
        Dim Binary As New BinaryFormatter
        Try
            Binary.Serialize(MemoryStream, ObjIn)

            Dim bteOut() As Byte
            ReDim bteOut(Convert.ToInt32(MemoryStream.Length - 1))
            bteOut = MemoryStream.ToArray()

            'create "HEX" in a string
            HexOut = ""
            For Pos As Integer = 0 To bteOut.Length - 1
                HexOut = HexOut & bteOut(Pos).ToString("x2").ToUpper
            Next Pos

            Return True
        Catch ex As Exception
            LogError("Z-Wave Error: Serializing (Hex) object " & ObjIn.ToString & " :" & ex.Message, Nothing, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' ObjOut must be a non-Nothing sample instance; only its runtime type is used, as the expected
    ''' type. The bytes are deserialized through KnownTypesBinder and accepted only when the
    ''' result's type equals that type exactly, so a subclass is rejected. Empty or Nothing input
    ''' returns False before ObjOut is touched. An InvalidCastException is silent. Other errors are
    ''' logged at debug level when Quiet is set, otherwise as errors with a backup warning.
    ''' </summary>
    Friend Function DeSerializeObject(ByRef bteIn() As Byte, ByRef ObjOut As Object, ByVal Source As String, Optional ByVal Quiet As Boolean = False) As Boolean
        If Source Is Nothing Then Source = "(Unknown)"
        ' A blank or whitespace-only Source is logged as "(Unknown)", just like Nothing.
        If String.IsNullOrEmpty(Source.Trim) Then Source = "(Unknown)"
        If bteIn Is Nothing Then Return False
        If bteIn.Length < 1 Then Return False
        If ObjOut Is Nothing Then Return False
        Dim MemoryStream As MemoryStream
        Dim Binary As New BinaryFormatter
        Dim any As Object
        Dim newtype As Type = Nothing
        Dim typeOut As Type = Nothing
        Try
            typeOut = ObjOut.GetType
            ' Once the type is captured, the caller's variable is cleared. Every later failure
            ' path therefore leaves ObjOut as Nothing rather than as the sample.
            ObjOut = Nothing
            ' The binder is consulted for each type named in the stream. A rejected type throws a
            ' SerializationException, which ends up in the general Catch below.
            Binary.Binder = New KnownTypesBinder(typeOut)
            MemoryStream = New MemoryStream(bteIn)
            any = Binary.Deserialize(MemoryStream)
            If any Is Nothing Then Return False
            newtype = any.GetType
            ' A well-formed stream of a different type still returns False, with ObjOut left as
            ' Nothing.
            If Not newtype.Equals(typeOut) Then Return False
            ObjOut = any
            If ObjOut Is Nothing Then Return False
            Return True
        Catch excast As InvalidCastException
            'do nothing
            Return False
        Catch ex As Exception
            If Quiet Then
                LogDebug("DeSerializing object from Bytes to " & IIf(typeOut Is Nothing, "(Unknown)", typeOut.ToString) & " from " & Source & ": " & ex.Message, Nothing, "")
            Else
                LogError("DeSerializing object from Bytes to " & IIf(typeOut Is Nothing, "(Unknown)", typeOut.ToString) & " from " & Source & ": " & ex.Message, Nothing, "")
                LogError("DeSerialization errors can cause a loss of data - make a backup of the \Data\Z-Wave directory and contact support if Z-Wave devices appear to be missing information.", Nothing, "")
            End If
        End Try
        Return False
    End Function
    ''' <summary>
    ''' The hex counterpart of the byte overload. Each pair of characters is parsed into one byte,
    ''' so "0AFF" gives bte_length 1 and two bytes. The result is then deserialized and type-checked
    ''' against ObjOut's runtime type in the same way. Failures other than InvalidCastException go
    ''' to the HomeSeer monitor log instead of LogError.
    ''' </summary>
    Public Function DeSerializeObject(ByRef HexIn As String, ByRef ObjOut As Object) As Boolean
        If HexIn Is Nothing Then Return False
        If String.IsNullOrEmpty(HexIn.Trim) Then Return False
        If ObjOut Is Nothing Then Return False

        Dim MemoryStream As MemoryStream
        Dim Binary As New BinaryFormatter
        Dim typeOut As Type = Nothing
        Try

            'create bytes from hex
            Dim bte_length As Integer = (HexIn.Length / 2) - 1
            Dim bteIn(bte_length) As Byte
            For Pos As Integer = 0 To bte_length
                bteIn(Pos) = System.Byte.Parse(HexIn.Substring(Pos * 2, 2), System.Globalization.NumberStyles.HexNumber)
            Next

            typeOut = ObjOut.GetType
            ' As in the byte overload, the caller's sample is cleared so that a failed conversion
            ' leaves Nothing.
            ObjOut = Nothing
            MemoryStream = New MemoryStream(bteIn)
            Dim any As Object = Binary.Deserialize(MemoryStream)
            If any Is Nothing Then Return False
            Dim newtype As Type = any.GetType
            If Not newtype.Equals(typeOut) Then Return False
            ObjOut = any
            If ObjOut Is Nothing Then Return False

            Return True
        Catch excast As InvalidCastException
            'do nothing
            Return False
        Catch ex As Exception
            ' If the failure happened before typeOut was captured, ObjOut still holds the sample,
            ' so its type names the target in the message.
            hsutil.WriteMon("Error", " DeSerializing object (HEX) to " & If(typeOut Is Nothing, ObjOut.GetType.ToString, typeOut.ToString) & ": " & ex.Message)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Restricts which types the BinaryFormatter may create during DeSerializeObject. _asms holds
    ''' the accepted application assemblies: the expected type's own assembly, the executing
    ''' assembly and the HomeSeerAPI assembly.
    ''' </summary>
    Private NotInheritable Class KnownTypesBinder
        Inherits SerializationBinder
        Private ReadOnly _asms As Assembly()
        Public Sub New(ByVal expected As Type)
            _asms = New Assembly() {expected.Assembly, Assembly.GetExecutingAssembly(), GetType(HomeSeerAPI.CAPI.CAPIControl).Assembly}
        End Sub
        ''' <summary>
        ''' Loads the named assembly and looks the type up without throwing. A missing or disallowed
        ''' type raises a SerializationException, which aborts the whole deserialization.
        ''' </summary>
        Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
            Dim t As Type = Assembly.Load(assemblyName).GetType(typeName, False)
            If t Is Nothing OrElse Not Allowed(t) Then Throw New SerializationException("Type not permitted: " & typeName)
            Return t
        End Function
        ''' <summary>
        ''' Checks a type recursively. Arrays are judged by their element type. A closed generic
        ''' passes only if every argument and its open definition pass. For example, List(Of String)
        ''' needs String and the System.Collections.Generic definition, and Nullable(Of Integer)
        ''' needs Integer and the Nullable(Of ) definition.
        ''' </summary>
        Private Function Allowed(ByVal t As Type) As Boolean
            If t.IsArray Then Return Allowed(t.GetElementType)
            If t.IsGenericType AndAlso Not t.IsGenericTypeDefinition Then
                For Each a As Type In t.GetGenericArguments
                    If Not Allowed(a) Then Return False
                Next
                Return Allowed(t.GetGenericTypeDefinition)
            End If
            ' Enums and primitive types are accepted from any assembly.
            If t.IsEnum OrElse t.IsPrimitive Then Return True
            ' Core library types are accepted only if they are one of the listed value types or
            ' String, a StringComparer, or come from the three collection and globalization
            ' namespaces. Any other core type is refused even though it is in a core assembly.
            If t.Assembly Is GetType(Object).Assembly Then
                If t Is GetType(String) OrElse t Is GetType(Decimal) OrElse t Is GetType(DateTime) OrElse t Is GetType(TimeSpan) OrElse t Is GetType(Guid) OrElse t Is GetType(Nullable(Of )) Then Return True
                If GetType(StringComparer).IsAssignableFrom(t) Then Return True
                Return t.Namespace = "System.Collections.Generic" OrElse t.Namespace = "System.Collections" OrElse t.Namespace = "System.Globalization"
            End If
            ' Every remaining type must come from one of the three assemblies captured in the
            ' constructor.
            Return Array.IndexOf(_asms, t.Assembly) >= 0
        End Function
    End Class
#End Region

#Region "Utility"
    ''' <summary>
    ''' Converts forward slashes to backslashes, so "Data/Z-Wave" becomes "Data\Z-Wave". A Nothing
    ''' path throws.
    ''' </summary>
    Friend Function FixPath(ByVal fpath As String) As String
        Return fpath.Replace("/", "\")
    End Function

    ''' <summary>
    ''' This module's own IIf, which unqualified IIf calls inside Util resolve to. It returns
    ''' TrueResult when condition is True and FalseResult otherwise, and both arguments are
    ''' evaluated by the caller before the call.
    ''' </summary>
    Public Function IIf(ByRef condition As Boolean, ByRef TrueResult As Object, ByRef FalseResult As Object) As Object
        Try
            If condition = True Then
                Return TrueResult
            End If
            Return FalseResult
        Catch ex As Exception
            Return FalseResult
        End Try
    End Function

#End Region

#Region "Z-Wave Device Configuration: implementation"
    ''' <summary>
    ''' Finds devices that can receive the same configuration as zd. zd must be a parent device
    ''' whose network can be resolved from its home ID. Each candidate must be a parent with a valid
    ''' node ID, must not be a scene controller button, and must match zd's manufacturer ID and
    ''' product type. Product ID must also match when Match_ID is set. zd itself can be in the
    ''' result, and no match returns Nothing rather than an empty array.
    ''' </summary>
    Friend Function Find_ZWave_Devices_Like_This(ByRef zd As clsZWaveDevice, ByVal Match_ID As Boolean, ByVal Loc As String, ByVal Loc2 As String) As clsZWaveDevice()
        If zd Is Nothing Then Return Nothing
        Dim ZWN As clsZWNetwork_V3dot0 = Nothing
        Dim LD As List(Of clsZWaveDevice)
        Dim ZD_TEST As clsZWaveDevice
        Dim Man_OK As Boolean
        Try
            'get the network (so we only find devices on the same Z-Wave network)
            ZWN = DM.Network_Get(zd.HomeIDRaw)
        Catch
            ZWN = Nothing
        End Try
        ' Returns without setting gMultiConfigResult when the network lookup fails or finds
        ' nothing. Only the two checks below leave a message for the caller.
        If ZWN Is Nothing Then Return Nothing
        If Not zd.PARENT Then
            gMultiConfigResult = "The device configured is not a Z-Wave device."
            Return Nothing
        End If

        ' Both values must be below 1 to reject. A device with manufacturer ID 0 and product type
        ' 3 still goes on to match by those values.
        If zd.ZWRoot.Manufacturer_ID < 1 And zd.ZWRoot.Manufacturer_Prod_Type < 1 Then
            gMultiConfigResult = "The device configured does not have a manufacturer ID or product type for use in finding other devices like it."
            Return Nothing
        End If

        If Loc Is Nothing Then Loc = ""
        If Loc2 Is Nothing Then Loc2 = ""

        'Add devices on the same network that have the Same Manufacturer ID (ZRoot) as us
        LD = New List(Of clsZWaveDevice)
        Try
            Dim dev_arr() As clsZWaveDevice = Nothing
            dev_arr = DM.Device_Get_All()
            If dev_arr IsNot Nothing AndAlso dev_arr.Count > 0 Then
                For Each zd_Test In dev_arr
                    If zd_Test Is Nothing Then Continue For

                    'Parents only - No Z-ways in HS3 allowed.
                    If zd_Test.CHILD Then Continue For

                    'We don't care about the Controller, so don't even offer up the chance to multi-configure it.
                    If ZWave_Utils.InvalidNode(zd_Test.Node_ID) Then Continue For

                    'Scene controller buttons are not offered for multi-configuration either.
                    If clsZwave.IsSceneControllerButton(zd_Test) Then Continue For

                    If zd_Test.ZWRoot.Manufacturer_ID = zd.ZWRoot.Manufacturer_ID And zd_Test.ZWRoot.Manufacturer_Prod_Type = zd.ZWRoot.Manufacturer_Prod_Type Then
                        Man_OK = False
                        'same ID and Prod Type - allow config?
                        If Match_ID Then
                            If zd_Test.ZWRoot.Manufacturer_Prod_ID = zd.ZWRoot.Manufacturer_Prod_ID Then Man_OK = True
                        Else
                            Man_OK = True
                        End If
                        If Man_OK Then
                            ' A blank Loc or the exact text "All" disables this filter; "all" in
                            ' lower case does not. Otherwise the comparison trims and ignores
                            ' case, so " Kitchen " matches "kitchen". A device with no HomeSeer
                            ' device record fails the filter.
                            If Loc.Trim <> "" And Loc <> "All" Then
                                If zd_Test.HSDV IsNot Nothing Then
                                    ' A Nothing location is written back to the device as an empty
                                    ' string so that Trim can be called on it.
                                    If zd_Test.HSDV.Location(hs) Is Nothing Then zd_Test.HSDV.Location(hs) = ""
                                    If Loc.Trim.ToLower = zd_Test.HSDV.Location(hs).Trim.ToLower Then
                                        'ok
                                    Else
                                        Man_OK = False
                                    End If
                                Else
                                    Man_OK = False
                                End If
                            End If
                            ' Applies the same rules to the second location field, independently
                            ' of the first, so a device must pass both when both are given.
                            If Loc2.Trim <> "" And Loc2 <> "All" Then
                                If zd_Test.HSDV IsNot Nothing Then
                                    If zd_Test.HSDV.Location2(hs) Is Nothing Then zd_Test.HSDV.Location2(hs) = ""
                                    If Loc2.Trim.ToLower = zd_Test.HSDV.Location2(hs).Trim.ToLower Then
                                        'ok
                                    Else
                                        Man_OK = False
                                    End If
                                Else
                                    Man_OK = False
                                End If
                            End If
                            If Man_OK Then LD.Add(zd_Test)
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            ' An exception stops the scan, but devices already collected are still returned.
            LogError("Exception finding devices for ZWave Multi-Config: " & ex.Message, Nothing, "")
        End Try

        If LD.Count < 1 Then Return Nothing
        Return LD.ToArray

    End Function
    Friend Sub ZWave_MultiConfig_Type_Config(ByRef zd As clsZWaveDevice, ByVal ConfigParm As Integer, ByVal ConfigValue As Integer, ByVal QueueFailure As Boolean)
    End Sub
    Friend Sub ZWave_MultiConfig_Type_ClimateControl(ByRef zd As clsZWaveDevice, ByVal ConfigValue As String)
    End Sub

#End Region

#Region "HSEvents"
    ''' <summary>
    ''' Links a parent and child device record in HomeSeer in four independent steps. Each step has
    ''' its own Try, so one failure is logged and the rest still run. The parent is marked
    ''' Parent_Root and gains the child. The child's associations are cleared before the parent is
    ''' added, so on success the child lists only this parent.
    ''' </summary>
    Friend Sub Associate_Devices(ByRef Parent As clsZWaveDevice, ByRef [Child] As clsZWaveDevice)
        If Parent Is Nothing Then Exit Sub
        If [Child] Is Nothing Then Exit Sub

        If Parent.HSDV Is Nothing Then Exit Sub
        If [Child].HSDV Is Nothing Then Exit Sub

        Try
            ' The relationship is written only when it differs, avoiding a needless update.
            If Parent.HSDV.Relationship(Globals.hs) <> Enums.eRelationship.Parent_Root Then
                Parent.HSDV.Relationship(Globals.hs) = Enums.eRelationship.Parent_Root
            End If
        Catch ex As Exception
            LogError("Exception setting the relationship to Parent/Root for " & DeviceName(Parent) & ": " & ex.Message, Nothing, "")
        End Try

        Try
            Parent.HSDV.AssociatedDevice_Add(Globals.hs, [Child].dvRef)
        Catch ex As Exception
            LogError("Exception associating Child " & [Child].dvRef.ToString & " with a parent of " & Parent.dvRef.ToString & " : " & ex.Message, Nothing, "")
        End Try

        Try
            [Child].HSDV.AssociatedDevice_ClearAll(Globals.hs)
        Catch ex As Exception
            LogError("Exception clearing all associations for Child " & [Child].dvRef.ToString & " : " & ex.Message, Nothing, "")
        End Try

        Try
            [Child].HSDV.AssociatedDevice_Add(Globals.hs, Parent.dvRef)
        Catch ex As Exception
            LogError("Exception associating Parent " & Parent.dvRef.ToString & " with a child of " & [Child].dvRef.ToString & " : " & ex.Message, Nothing, "")
        End Try

    End Sub
#End Region

    ''' <summary>
    ''' Lists interface models for selection. a_NONE, ZNET, HS_UZB and ZWAVE_ME_UZB come first in
    ''' that fixed order, then every other enum value in declaration order. INTERNAL is never
    ''' listed. Any error returns the list built so far.
    ''' </summary>
    Friend Function GetIFModelList() As ZwaveInterfaceModel()
        Dim MList As New List(Of ZwaveInterfaceModel)
        Dim Zif As clsZW_IFace = Nothing

        Try
            'make sure a-None is first
            MList.Add(ZwaveInterfaceModel.a_NONE)
            MList.Add(ZwaveInterfaceModel.ZNET)
            MList.Add(ZwaveInterfaceModel.HS_UZB)
            MList.Add(ZwaveInterfaceModel.ZWAVE_ME_UZB)

            Dim TEMm As Object
            For Each TEMm In [Enum].GetValues(GetType(ZwaveInterfaceModel))
                Dim X As ZwaveInterfaceModel = TEMm
                ' Skips the four models already added so none appears twice, and leaves INTERNAL
                ' out entirely.
                If X = ZwaveInterfaceModel.a_NONE Or X = ZwaveInterfaceModel.INTERNAL Or X = ZwaveInterfaceModel.ZNET Or X = ZwaveInterfaceModel.HS_UZB Or X = ZwaveInterfaceModel.ZWAVE_ME_UZB Then Continue For
                Try
                    MList.Add(X)
                Catch ex As Exception
                End Try
            Next
        Catch
        End Try
        Return MList.ToArray
    End Function

    ''' <summary>
    ''' Turns a meter-supported scale value MS into a report scale index, with 15 meaning
    ''' unsupported. From version 2 on, MS must be a single bit and the index is that bit's
    ''' position. For electric meters, 16 is bit 4 and gives 4, and 64 gives 6; gas and water stop
    ''' at 8 giving 3. Any combined mask such as 3 gives 15. In version 1, electric and gas map only
    ''' 0 to 0, water maps 0, 1 and 2 to themselves, and any other meter type always gives 15.
    ''' </summary>
    Friend Function Convert_Meter_Support_to_Report(ByVal MT As ZW_ConstantsEnums.METER_REPORT_METER_TYPE, ByVal MS As Byte, ByVal ccver As Byte) As Byte
        Select Case MT
            Case METER_REPORT_METER_TYPE.Electric_meter
                If ccver = 1 Then
                    Select Case MS
                        Case 0
                            Return 0
                        Case Else
                            Return 15
                    End Select
                Else
                    Select Case MS
                        Case 1
                            Return 0
                        Case 2
                            Return 1
                        Case 4
                            Return 2
                        Case 8
                            Return 3
                        Case 16
                            Return 4
                        Case 32
                            Return 5
                        Case 64
                            Return 6
                        Case Else
                            Return 15
                    End Select
                End If
            Case METER_REPORT_METER_TYPE.Gas_meter
                If ccver = 1 Then
                    Select Case MS
                        Case 0
                            Return 0
                        Case Else
                            Return 15
                    End Select
                Else
                    Select Case MS
                        Case 1
                            Return 0
                        Case 2
                            Return 1
                        Case 4
                            Return 2
                        Case 8
                            Return 3
                        Case Else
                            Return 15
                    End Select
                End If
            Case METER_REPORT_METER_TYPE.Water_meter
                If ccver = 1 Then
                    Select Case MS
                        Case 0
                            Return 0
                        Case 1
                            Return 1
                        Case 2
                            Return 2
                        Case Else
                            Return 15
                    End Select
                Else
                    Select Case MS
                        Case 1
                            Return 0
                        Case 2
                            Return 1
                        Case 4
                            Return 2
                        Case 8
                            Return 3
                        Case Else
                            Return 15
                    End Select
                End If
        End Select
        Return 15
    End Function

    ''' <summary>
    ''' Reverse of the version 2 table above: scale index n becomes the bit 2^n, so electric 4 gives
    ''' 16, and anything out of range gives 0. There is no version 1 branch. For water 1 this gives
    ''' 2, whereas the version 1 forward mapping used 1 for that scale.
    ''' </summary>
    Friend Function Convert_Meter_Report_to_Support(ByVal MT As ZW_ConstantsEnums.METER_REPORT_METER_TYPE, ByVal MR As Byte) As Byte
        Select Case MT
            Case METER_REPORT_METER_TYPE.Electric_meter
                Select Case MR
                    Case 0
                        Return 1
                    Case 1
                        Return 2
                    Case 2
                        Return 4
                    Case 3
                        Return 8
                    Case 4
                        Return 16
                    Case 5
                        Return 32
                    Case 6
                        Return 64
                    Case Else
                        Return 0
                End Select
            Case METER_REPORT_METER_TYPE.Gas_meter
                Select Case MR
                    Case 0
                        Return 1
                    Case 1
                        Return 2
                    Case 2
                        Return 4
                    Case 3
                        Return 8
                    Case Else
                        Return 0
                End Select
            Case METER_REPORT_METER_TYPE.Water_meter
                Select Case MR
                    Case 0
                        Return 1
                    Case 1
                        Return 2
                    Case 2
                        Return 4
                    Case 3
                        Return 8
                    Case Else
                        Return 0
                End Select
        End Select
        Return 0
    End Function
    ''' <summary>
    ''' Stops at the first zero byte, so {72,105,0,65} gives "Hi". An array with no zero byte is
    ''' converted whole.
    ''' </summary>
    Friend Function ByteArrayToStringUpToNull(ByVal byte_arr() As Byte) As String
        Dim i As Integer
        Dim sstr As String = ""

        For i = 0 To byte_arr.Length - 1
            If byte_arr(i) = 0 Then Exit For
            sstr = sstr & Chr(byte_arr(i))
        Next

        Return sstr
    End Function

    ''' <summary>
    ''' Reports the version of the assembly running this code, in Version.ToString form.
    ''' </summary>
    Public Function PluginVersion() As String
        Return System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString
    End Function


    ''' <summary>
    ''' Hex drops leading zeros, so the padding keeps two digits per byte; 0x0A gives "0A" and 0xFF
    ''' gives "FF". This matches SerializeObject's hex layout, and uppercase letters come from Hex
    ''' itself.
    ''' </summary>
    Public Function EncodeHex(ByRef bte() As Byte) As String
        Dim builder As New StringBuilder
        For i As Integer = 0 To bte.Length - 1
            builder.Append(Hex(bte(i)).PadLeft(2, "0"c))
        Next
        Return builder.ToString
    End Function

    ''' <summary>
    ''' For even-length text the upper bound (Len-2)/2 yields Len/2 bytes; for example, ten
    ''' characters give five bytes. Mid is 1-based, so pos-1 halved is the zero-based byte index,
    ''' and Convert.ToByte accepts upper or lower case.
    ''' </summary>
    Public Function DecodeHex(ByRef txt As String) As Byte()
        ' expecting a string of hex such as "0013415a00"
        ' the return is a byte array suitable for sending
        ' to a RF device

        ' declare a byte array variable for storing the bytes
        Dim bytes(CInt((Len(txt) - 2) / 2)) As Byte

        ' iterate through the string, 2 characters at a time
        For pos As Integer = 1 To Len(txt) - 1 Step 2
            ' convert the 2 characters into a byte
            ' and add to the byte array
            bytes(CInt((pos - 1) / 2)) = Convert.ToByte(Mid(txt, pos, 2), 16)
        Next

        Return bytes
    End Function

    ''' <summary>
    ''' Returns the serial port names the system reports, possibly none. If the query throws, the
    ''' caller gets a one-element array whose entry is Nothing rather than an empty array.
    ''' </summary>
    Public Function GetPortNamesWrapper() As String()
        Dim ports(0) As String
        Try
            ports = SerialPort.GetPortNames()
        Catch ex As Exception

        End Try
        Return ports
    End Function

    ''' <summary>
    ''' Returns three strings whose shape does not depend on the argument. When the square root of
    ''' ptr equals 5943 exactly, the strings are built from the first 100 codes of _UI_Sync_Table
    ''' and of _UI_Sync_Row and 16 codes of _UI_Sync_Column, each through Chr and en_US. Any other
    ''' value, including a negative one whose root is NaN, gets random strings of the same lengths.
    ''' </summary>
    Friend Function _UI_Sync_Array(ByVal ptr As Double) As String()
        Dim sPtr As Double = 0
        Try
            sPtr = System.Math.Sqrt(ptr)
        Catch
            sPtr = 0
        End Try
        If sPtr = 5943 Then
            Dim _UI_Array(2) As String
            _UI_Array(0) = ""
            _UI_Array(1) = ""
            _UI_Array(2) = ""
            For I As Integer = 0 To 99
                _UI_Array(0) &= Convert.ToChar(Chr(_UI_Sync_Table(I)), en_US)
                _UI_Array(1) &= Convert.ToChar(Chr(_UI_Sync_Row(I)), en_US)
            Next
            For I As Integer = 0 To 15
                _UI_Array(2) &= Convert.ToChar(Chr(_UI_Sync_Column(I)), en_US)
            Next
            Return _UI_Array
        End If
        Dim x As Integer = 0
        Dim _UI_Array_b(2) As String
        ' The seed is the current time of day in whole seconds, so calls made close together get
        ' the same seed and return identical strings.
        Dim rnd As Random = New Random(Convert.ToInt32(Now.TimeOfDay.TotalSeconds))
        _UI_Array_b(0) = ""
        _UI_Array_b(1) = ""
        _UI_Array_b(2) = ""
        ' Writes 216 random characters with codes 1 to 126. Indexes 0 to 99 go to the first
        ' string; after index 99 x moves on, so indexes 100 to 199 fill the second string. After
        ' 199, the last 16 go to the third, matching the 100, 100 and 16 lengths of the table
        ' path.
        For I As Integer = 0 To 215
            _UI_Array_b(x) &= Chr(rnd.Next(1, 127))
            If I = 99 Then
                x += 1
            End If
            If I = 199 Then
                x += 1
            End If
        Next
        Return _UI_Array_b
    End Function

End Module

' Rebuilds the plug-in's in-memory Z-Wave node from the named extra data stored on a HomeSeer
' device, and supplies small helpers for home ID text, random references and Z-Wave.ini access.
' CreateZWDeviceFromHSInfo turns the stored eight-character home ID into four bytes with
' HomeIDRawFromString and makes sure DM holds that network. It then reuses or creates the node
' root, copies the stored fields onto the root, the device data and the network's per-node tables,
' and finally registers the device with DM and saves both the device and the network. The INI
' helpers all read or write "Z-Wave.ini" through hs.
Imports ZWaveLib
Imports ZWaveLib.CommandClasses
Imports Zensys.ZWave

Partial Module Util

    ''' <summary>
    ''' Returns True only after the rebuilt device has been added to DM and queued for saving; every
    ''' earlier failure logs and returns False. The key check compares against the lowercase names
    ''' "homeid" and "node_id", so GetNamedKeys must return them in that case.
    ''' </summary>
    Private Function CreateZWDeviceFromHSInfo(ByRef dv As Scheduler.Classes.DeviceClass) As Boolean

        If dv Is Nothing Then Return False

        Dim ExtraData As HomeSeerAPI.PlugExtraData.clsPlugExtraData = Nothing

        Try

            ExtraData = dv.PlugExtraData_Get(hs)
            If ExtraData Is Nothing Then Return False
            ' Fewer than 20 named entries is treated as an incomplete record, so no rebuild is
            ' attempted.
            If ExtraData.NamedCount < 20 Then Return False

            Dim eKeys() As String = Nothing
            eKeys = ExtraData.GetNamedKeys
            If eKeys Is Nothing OrElse eKeys.Count < 2 Then Return False

            If Not eKeys.Contains("HomeID".ToLower) Then Return False
            If Not eKeys.Contains("Node_ID".ToLower) Then Return False

            Dim sHID As String = ""
            Dim NodeID As Byte = 0
            Dim HID_Raw(3) As Byte

            Try
                ' A missing, non-numeric or out-of-range (above 255) Node_ID does not abort; the
                ' node is built as node 0.
                NodeID = CByte(ExtraData.GetNamed("Node_ID"))
            Catch ex As Exception
                NodeID = 0
            End Try

            sHID = ExtraData.GetNamed("HomeID").ToString
            ' The home ID must be eight characters after trimming, e.g. "0A1B2C3D", which
            ' HomeIDRawFromString turns into the bytes 0A, 1B, 2C, 3D.
            If sHID.Trim.Length <> 8 Then Return False
            HID_Raw = HomeIDRawFromString(sHID)
            If Not ValidHomeID(HID_Raw) Then Return False

            If Not DM.Network_Exists(sHID) Then

                LogWarning("Z-Wave is creating an internal node structure from information in a HomeSeer device, but the network referenced in the device is not currently active in Z-Wave (" & sHID & ").", Nothing, "")

                Try

                    If Not DM.Network_Add_New(HID_Raw) Then
                        LogError("Cannot recreate a node from the HomeSeer device - creation of the network failed.", Nothing, "")
                        Return False
                    End If

                Catch ex As Exception

                    ' If Network_Add_New throws, the rebuild continues only when the network
                    ' exists anyway. If that check also throws, execution falls through and the
                    ' Network_Get_30 lookup below decides.
                    Try
                        If Not DM.Network_Exists(sHID) Then Return False
                    Catch
                    End Try

                End Try

            End If

            Dim devNet As clsZWNetwork_V3dot0 = Nothing

            Try
                devNet = DM.Network_Get_30(sHID)
            Catch ex As Exception
                devNet = Nothing
            End Try

            If devNet Is Nothing Then
                LogError("Cannot recreate a node from the HomeSeer device - failed to retrieve the network after creating it.", Nothing, "")
                Return False
            End If

            Dim TheRoot As clsZWaveRoot_3dot0 = Nothing
            Dim RootAlreadyExists As Boolean = False

            ' An existing root on the network is reused and flagged, so that it is not overwritten
            ' when roots are assigned further down.
            If devNet.ZWRoot(NodeID) Is Nothing Then
                Try
                    TheRoot = New clsZWaveRoot_3dot0(NodeID, HID_Raw)
                Catch ex As Exception
                    TheRoot = Nothing
                End Try
            Else
                TheRoot = devNet.ZWRoot(NodeID)
                RootAlreadyExists = True
            End If

            If TheRoot Is Nothing Then
                LogError("Cannot recreate a node from the HomeSeer device - creation of the node root failed.", Nothing, "")
                Return False
            End If

            Dim zDev As clsZWaveDevice = Nothing

            Try
                ' dv.Ref ties the new Z-Wave device to the HomeSeer device it is rebuilt from.
                zDev = New clsZWaveDevice(HID_Raw, NodeID, dv.Ref(Nothing))
            Catch ex As Exception
                zDev = Nothing
            End Try

            If zDev Is Nothing Then
                LogError("Cannot recreate a node from the HomeSeer device - creation of the node object failed.", Nothing, "")
                Return False
            End If

            ' Each optional field sits in its own Try, so a missing or unconvertible key leaves
            ' only that field at its default and the rest still load.
            Try
                zDev.ZWData.Relationship = CInt(ExtraData.GetNamed("Relationship"))
            Catch ex As Exception
            End Try

            Try
                TheRoot.BasicType = CByte(ExtraData.GetNamed("BasicType"))
            Catch ex As Exception
            End Try

            Try
                TheRoot.Capability = CByte(ExtraData.GetNamed("Capability"))
            Catch ex As Exception
            End Try

            Try
                TheRoot.GenericType = CByte(ExtraData.GetNamed("GenericType"))
            Catch ex As Exception
            End Try

            Try
                TheRoot.Security = CByte(ExtraData.GetNamed("Security"))
            Catch ex As Exception
            End Try

            Try
                TheRoot.SpecificType = CByte(ExtraData.GetNamed("SpecificType"))
            Catch ex As Exception
            End Try

            Try
                ' Controlled and supported command class lists, plain and secure, are stored per
                ' node on the network rather than on the device.
                devNet.Classes_Controlled(NodeID) = CType(ExtraData.GetNamed("Classes_Controlled"), Zensys.ZWave.CommandClasses.Types())
            Catch ex As Exception
            End Try

            Try
                devNet.Classes_Controlled_Secure(NodeID) = CType(ExtraData.GetNamed("Classes_Controlled_Secure"), Zensys.ZWave.CommandClasses.Types())
            Catch ex As Exception
            End Try

            Try
                devNet.Classes_Supported(NodeID) = CType(ExtraData.GetNamed("Classes_Supported"), Zensys.ZWave.CommandClasses.Types())
            Catch ex As Exception
            End Try

            Try
                devNet.Classes_Supported_Secure(NodeID) = CType(ExtraData.GetNamed("Classes_Supported_Secure"), Zensys.ZWave.CommandClasses.Types())
            Catch ex As Exception
            End Try

            ' When the new device has no root, TheRoot is also placed in the main controller's
            ' LocalRoot table for this node.
            If zDev.ZWRoot Is Nothing Then
                Try
                    devNet.gZWave.ZWMain.LocalRoot(NodeID) = TheRoot
                Catch ex As Exception
                End Try
            End If

            ' A new root is stored on the network only here, after its type fields are filled in.
            If Not RootAlreadyExists Then
                devNet.ZWRoot(NodeID) = TheRoot
            End If

            If zDev.ZWData Is Nothing Then
                LogError("Cannot recreate a node from the HomeSeer device - creation of the node DATA object failed.", Nothing, "")
                Return False
            End If

            ' Unlike the optional fields above, these conversions share one Try. Any failure logs,
            ' returns False and skips DM.Device_Add, but a root already stored on the network
            ' stays in place.
            Try

                zDev.ZWData.CCBasic = CBool(ExtraData.GetNamed("CCBasic"))
                zDev.ZWData.ccs_Scale = CByte(ExtraData.GetNamed("ccs_Scale"))
                zDev.ZWData.ccs_SubType = CByte(ExtraData.GetNamed("ccs_SubType"))
                zDev.ZWData.ccs_Type = CByte(ExtraData.GetNamed("ccs_Type"))
                zDev.ZWData.CommandClass = CType(ExtraData.GetNamed("CommandClass"), Zensys.ZWave.CommandClasses.Types)
                zDev.ZWData.CommandClass_Instance = CInt(ExtraData.GetNamed("CommandClass_Instance"))
                zDev.ZWData.CommandClass_Version = CByte(ExtraData.GetNamed("CommandClass_Version"))

                Try
                    ' Mirrors the class version into the network's table keyed by node and command
                    ' class; a failure here does not stop the load.
                    devNet.CCVersion(zDev.Node_ID, zDev.ZWData.CommandClass) = zDev.ZWData.CommandClass_Version
                Catch ex As Exception
                End Try

                zDev.ZWData.GotCCVersion = CBool(ExtraData.GetNamed("GotCCVersion"))
                zDev.ZWRoot.Manufacturer_ID = CInt(ExtraData.GetNamed("Manufacturer_ID"))
                zDev.ZWRoot.Manufacturer_Prod_ID = CUShort(ExtraData.GetNamed("Manufacturer_Prod_ID"))
                zDev.ZWRoot.Manufacturer_Prod_Type = CUShort(ExtraData.GetNamed("Manufacturer_Prod_Type"))

                Dim bData() As Byte = Nothing

                ' Each serialized blob is decoded only when it is longer than 5 bytes. A missing
                ' or shorter blob leaves the root field untouched, while a failed decode stores
                ' Nothing. Each blob passes its own tag to DeSerializeObject.
                bData = CType(ExtraData.GetNamed("Multi_Channel_Endpoint_Caps"), Byte())
                Dim MC_EndPoint_Caps As New List(Of MCPacket)

                If bData IsNot Nothing AndAlso bData.Count > 5 Then
                    Try
                        ' The list is passed as an Object and cast back afterwards, so a result of
                        ' any other type ends in the Catch.
                        Dim oList As Object = MC_EndPoint_Caps
                        DeSerializeObject(bData, oList, "[CFHS(A)]", False)
                        MC_EndPoint_Caps = DirectCast(oList, List(Of MCPacket))
                    Catch ex As Exception
                        MC_EndPoint_Caps = Nothing
                    End Try
                    zDev.ZWRoot.Multi_Channel_Endpoint_Caps = MC_EndPoint_Caps
                End If


                bData = CType(ExtraData.GetNamed("Multi_Instance_Info"), Byte())
                Dim MultiInstance_Info As New MIPacket

                If bData IsNot Nothing AndAlso bData.Count > 5 Then
                    Try
                        Dim oList As Object = MultiInstance_Info
                        DeSerializeObject(bData, oList, "[CFHS(B)]", False)
                        MultiInstance_Info = DirectCast(oList, MIPacket)
                    Catch ex As Exception
                        MultiInstance_Info = Nothing
                    End Try
                    zDev.ZWRoot.Multi_Instance_Info = MultiInstance_Info
                End If


                Try
                    ' All version fields share one Try, so the first failed conversion leaves that
                    ' field and all later fields in this group unset.
                    zDev.ZWRoot.Node_Version_Info._App = CSng(ExtraData.GetNamed("Node_Version_App"))
                    zDev.ZWRoot.Node_Version_Info._AppString = CStr(ExtraData.GetNamed("Node_Version_AppString"))
                    ' An empty app version string falls back to the numeric value as text, e.g.
                    ' 3.5 becomes "3.5".
                    If zDev.ZWRoot.Node_Version_Info._AppString = "" Then zDev.ZWRoot.Node_Version_Info._AppString = zDev.ZWRoot.Node_Version_Info._App.ToString
                    zDev.ZWRoot.Node_Version_Info._LibType = CType(ExtraData.GetNamed("Node_Version_LibType"), Zensys.ZWave.Enums.Libraries)
                    zDev.ZWRoot.Node_Version_Info._ZWave = CSng(ExtraData.GetNamed("Node_Version_ZWave"))
                    zDev.ZWRoot.Node_Version_Info._Hardware = CByte(ExtraData.GetNamed("Node_Version_Hardware"))
                    zDev.ZWRoot.Node_Version_Info._Firm_Sub_0 = CSng(ExtraData.GetNamed("Node_Version_Firm_Sub_0"))
                    zDev.ZWRoot.Node_Version_Info._Firm_Sub_1 = CSng(ExtraData.GetNamed("Node_Version_Firm_Sub_1"))
                    zDev.ZWRoot.Node_Version_Info._Firm_Sub_2 = CSng(ExtraData.GetNamed("Node_Version_Firm_Sub_2"))
                Catch ex As Exception
                End Try

                ' A Z-Wave version still at 0 means the detailed keys were absent or failed. Both
                ' versions are then parsed from the single "Node_Version" string, if there is one.
                If zDev.ZWRoot.Node_Version_Info._ZWave = 0 Then
                    Dim sVer As String = ""
                    sVer = CStr(ExtraData.GetNamed("Node_Version"))
                    If sVer IsNot Nothing AndAlso Not String.IsNullOrEmpty(sVer.Trim) Then
                        zDev.ZWRoot.Node_Version_Info._ZWave = ZWave_Lib_Version(sVer)
                        zDev.ZWRoot.Node_Version_Info._App = ZWave_App_Version(sVer)
                    End If
                End If

                bData = CType(ExtraData.GetNamed("PollChanges"), Byte())
                Dim PollCh As New List(Of PollChange)

                If bData IsNot Nothing AndAlso bData.Count > 5 Then
                    Try
                        Dim oList As Object = PollCh
                        DeSerializeObject(bData, oList, "[CFHS(C)]", False)
                        PollCh = DirectCast(oList, List(Of PollChange))
                    Catch ex As Exception
                        PollCh = Nothing
                    End Try
                    zDev.ZWData.PollChanges = PollCh
                End If

                ' PollRate and the fields that follow have no Try of their own, so a bad value
                ' here aborts the whole load through the outer data Catch.
                zDev.ZWData.PollRate = CInt(ExtraData.GetNamed("PollRate"))

                bData = CType(ExtraData.GetNamed("Scene"), Byte())
                ' The scene object is built for this home ID before decoding. Unlike the other
                ' blobs, a failed decode keeps the scene already on the device data instead of
                ' storing Nothing.
                Dim Scenes As New clsZWScene(HID_Raw)

                If bData IsNot Nothing AndAlso bData.Count > 5 Then
                    Try
                        Dim oScene As Object = Scenes
                        DeSerializeObject(bData, oScene, "[CFHS(D)]", False)
                        Scenes = DirectCast(oScene, clsZWScene)
                    Catch ex As Exception
                        Scenes = Nothing
                    End Try
                    If Scenes IsNot Nothing Then zDev.ZWData.Scene = Scenes
                End If

                zDev.ZWData.Scene_Button = CByte(ExtraData.GetNamed("Scene_Button"))
                zDev.ZWData.Support_Byte = CType(ExtraData.GetNamed("Support_Byte"), Byte())
                zDev.ZWData.Support_UShort = CType(ExtraData.GetNamed("Support_UShort"), UShort())

                bData = CType(ExtraData.GetNamed("WakeUp_Support"), Byte())
                Dim WU_Support As New strWakeUp_Supported

                If bData IsNot Nothing AndAlso bData.Count > 5 Then
                    Try
                        Dim oList As Object = WU_Support
                        DeSerializeObject(bData, oList, "[CFHS(E)]", False)
                        WU_Support = DirectCast(oList, strWakeUp_Supported)
                    Catch ex As Exception
                        WU_Support = Nothing
                    End Try
                    zDev.ZWRoot.WakeUp_Support = WU_Support
                End If

            Catch ex As Exception
                LogError("Cannot recreate a node from the HomeSeer device - population of the node DATA object failed. (" & ex.Message & ")", Nothing, "")
                Return False
            End Try

            Try
                ' Z-Wave Plus info is optional; a missing value or one of the wrong type leaves it
                ' unset.
                zDev.ZWRoot.ZWPlusInfo = DirectCast(ExtraData.GetNamed("ZWPlusInfo"), ZWavePlusInfo)
            Catch ex As Exception
            End Try

            ' Device_Add can fail, for example, when DM already holds a device with this dvRef;
            ' nothing is saved in that case.
            If Not DM.Device_Add(zDev) Then
                LogError("ERROR: Newly created device (" & DeviceName(zDev) & " failed to be added to the data manager, potential duplicate Ref=" & zDev.dvRef.ToString, Nothing, "")
                Return False
            End If

            If zDev.HSDV IsNot Nothing Then
                ' Writes the same extra data back onto the device object linked to zDev.
                zDev.HSDV.PlugExtraData_Set(hs) = ExtraData
            End If

            ' Saves the device under its ref and then the network under 0, so that the per-node
            ' tables changed above are persisted too.
            DoDBConfigItem(DBDoWhat.SaveZWDevice, zDev, zDev.dvRef)
            DoDBConfigItem(DBDoWhat.SaveZWNetwork, devNet, 0)

        Catch ex As Exception
            LogWarning("Exception loading Z-Wave device information from the HomeSeer device: " & ex.Message, Nothing, "")
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Builds a timestamp to ten-thousandths of a second followed by a random number from 0 to
    ''' 9999. Because the format is "####", the suffix is not padded: 42 gives "42" and 0 gives
    ''' nothing, so the suffix is zero to four digits long.
    ''' </summary>
    Friend Function GTS() As String

        ' Randomize reseeds the generator from the system timer on every call.
        Randomize()
        Return Format(Date.Now, "dd-MMM-yyyy HH:mm:ss.ffff") & Format(CInt((9999 * Rnd())), "####")

    End Function

    ''' <summary>
    ''' Keeps only the low eight bits, e.g. 300 (&amp;H12C) gives 44 (&amp;H2C) and -1 gives 255, so
    ''' CByte never overflows.
    ''' </summary>
    Friend Function CITB(ByVal i As Integer) As Byte

        Return CByte(i And &HFF)

    End Function

    ''' <summary>
    ''' Picks random refs in the range 1 to 9999 and retries until it gets one that is not 0 or 1
    ''' and is not already known to HomeSeer. The result is therefore between 2 and 9999.
    ''' </summary>
    Friend Function GenDevRef() As Integer

        Dim devRef As Integer
        Dim newdev As Scheduler.Classes.DeviceClass = Nothing

GenDevRef_Start:
        Randomize()
        ' Rnd is below 1, so 9999 * Rnd() + 1 truncates to a value from 1 to 9999.
        devRef = CInt(Int((9999 * Rnd()) + 1))
        If devRef = 0 Or devRef = 1 Then GoTo GenDevRef_Start
        Dim devAdded As Boolean = False
        ' DeviceExistsRef returns true even if an orphan set exists (without the GR and VG parts).  Must not create a second device with the same ref until we figure out how to handle that.
        If hs.DeviceExistsRef(devRef) Then
            GoTo GenDevRef_Start
        End If

        Return devRef

    End Function

    ''' <summary>
    ''' Formats exactly four bytes as eight uppercase hex digits with no separator, e.g. {10, 27,
    ''' 44, 61} gives "0A1B2C3D". Nothing or any other length gives "".
    ''' </summary>
    Friend Function HomeIDRawToString(ByVal HIDRaw() As Byte) As String

        If HIDRaw Is Nothing Then Return ""
        If HIDRaw.Length <> 4 Then Return ""

        Dim sRes As String = ""

        Dim i As Integer
        For i = 0 To 3
            If sRes.Trim = "" Then
                ' "x2" pads each byte to two digits, so 10 becomes "0a" before upper-casing; this
                ' keeps the result at eight characters.
                sRes = HIDRaw(i).ToString("x2").ToUpper
            Else
                sRes = sRes & HIDRaw(i).ToString("x2").ToUpper
            End If
        Next

        Return sRes.ToUpper

    End Function

    ''' <summary>
    ''' Formats the same four bytes in hyphenated form, e.g. "0A-1B-2C-3D"; HomeIDRawFromINIString
    ''' reads this form back.
    ''' </summary>
    Friend Function HomeIDRawToINIString(ByVal HIDRaw() As Byte) As String

        If HIDRaw Is Nothing Then Return ""
        If HIDRaw.Length <> 4 Then Return ""

        Dim sRes As String = ""

        Dim i As Integer
        For i = 0 To 3
            If sRes.Trim = "" Then
                sRes = HIDRaw(i).ToString("x2").ToUpper
            Else
                sRes = sRes & "-" & HIDRaw(i).ToString("x2").ToUpper
            End If
        Next

        Return sRes.ToUpper

    End Function

    ''' <summary>
    ''' Parses the hyphenated form into four bytes, e.g. "0A-1B-2C-3D" gives {10, 27, 44, 61}. Input
    ''' without a hyphen, with a part count other than four, with a blank part, or with a part that
    ''' is not a hex byte returns a fresh four-byte array instead.
    ''' </summary>
    Friend Function HomeIDRawFromINIString(ByVal sIN As String) As Byte()

        Dim res(3) As Byte

        If sIN Is Nothing Then Return res
        If String.IsNullOrEmpty(sIN.Trim) Then Return res
        If Not sIN.Contains("-") Then Return res

        Dim parts() As String = Nothing

        parts = Split(sIN, "-")
        If parts Is Nothing Then Return res
        If parts.Length <> 4 Then Return res

        Try
            Dim i As Integer
            For i = 0 To 3
                If parts(i) Is Nothing Then
                    res = New Byte(3) {}
                    Return res
                End If
                If String.IsNullOrEmpty(parts(i).Trim) Then
                    res = New Byte(3) {}
                    Return res
                End If
            Next
        Catch ex As Exception
            res = New Byte(3) {}
            Return res
        End Try

        Try
            Dim i As Integer
            For i = 0 To 3
                ' Byte.Parse with HexNumber accepts up to "FF"; a part such as "100" overflows and
                ' is caught below.
                res(i) = Byte.Parse(parts(i).Trim, System.Globalization.NumberStyles.HexNumber)
            Next
        Catch ex As Exception
            res = New Byte(3) {}
            Return res
        End Try

        Return res

    End Function

    ''' <summary>
    ''' Parses the unseparated eight-digit form written by HomeIDRawToString. Any failure returns a
    ''' fresh four-byte array rather than a partly filled one.
    ''' </summary>
    Friend Function HomeIDRawFromString(ByVal sIN As String) As Byte()

        Dim res(3) As Byte

        If sIN Is Nothing Then Return res
        If String.IsNullOrEmpty(sIN.Trim) Then Return res
        If sIN.Trim.Length <> 8 Then Return res

        Dim parts(3) As String
        Dim iLast As Integer = 0
        Dim iPos As Integer
        ' The start position iPos + iLast steps through 1, 3, 5 and 7, so Mid takes the characters
        ' 1-2, 3-4, 5-6 and 7-8.
        For iPos = 1 To 4
            parts(iPos - 1) = Mid(sIN, iPos + iLast, 2)
            iLast = iPos
        Next

        Try
            Dim i As Integer
            For i = 0 To 3
                If parts(i) Is Nothing Then
                    res = New Byte(3) {}
                    Return res
                End If
                If String.IsNullOrEmpty(parts(i).Trim) Then
                    res = New Byte(3) {}
                    Return res
                End If
            Next
        Catch ex As Exception
            res = New Byte(3) {}
            Return res
        End Try

        Try
            Dim i As Integer
            For i = 0 To 3
                res(i) = Byte.Parse(parts(i).Trim, System.Globalization.NumberStyles.HexNumber)
            Next
        Catch ex As Exception
            res = New Byte(3) {}
            Return res
        End Try

        Return res

    End Function

    ''' <summary>
    ''' A Nothing section or key returns "" and not the default, while a blank one returns
    ''' DefaultValue. The section is trimmed before lookup but the key is passed as given.
    ''' </summary>
    Friend Function GetINISetting(ByVal Section As String, ByVal Key As String, ByVal DefaultValue As String) As String

        If Section Is Nothing Then Return ""
        If Key Is Nothing Then Return ""
        If DefaultValue Is Nothing Then DefaultValue = ""

        If String.IsNullOrEmpty(Section.Trim) Then Return DefaultValue
        If String.IsNullOrEmpty(Key.Trim) Then Return DefaultValue
        If hs Is Nothing Then Return ""

        Return hs.GetINISetting(Section.Trim, Key, DefaultValue, "Z-Wave.ini")

    End Function

    ''' <summary>
    ''' Returns the whole named section of Z-Wave.ini as HomeSeer provides it, or "" when the
    ''' section name is missing or blank or hs is unavailable.
    ''' </summary>
    Friend Function GetINISection(ByVal Section As String) As String

        If Section Is Nothing Then Return ""
        If String.IsNullOrEmpty(Section.Trim) Then Return ""
        If hs Is Nothing Then Return ""

        Return hs.GetINISection(Section.Trim, "Z-Wave.ini")

    End Function

    ''' <summary>
    ''' Returns False for a missing or blank section name, a missing hs, or an exception from
    ''' HomeSeer, and True otherwise.
    ''' </summary>
    Friend Function ClearINISection(ByVal Section As String) As Boolean

        If Section Is Nothing Then Return False
        If String.IsNullOrEmpty(Section.Trim) Then Return False
        If hs Is Nothing Then Return False

        Try
            hs.ClearINISection(Section.Trim, "Z-Wave.ini")
        Catch ex As Exception
            Return False
        End Try

        Return True

    End Function

End Module

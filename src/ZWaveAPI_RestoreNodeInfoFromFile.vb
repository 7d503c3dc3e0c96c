' Restores a controller's network from a text file, and answers node-capability and routing
' questions from the LocalRoot table. RestoreNodeInfoFromFile reads and cleans the file, erases
' the controller, and writes the home ID. It then soft-resets, reruns InitProc, and writes each
' node record, either as raw memory buffers or through StoreNodeInfo depending on CTRL_ChipType,
' and ends with another soft reset. Each controller request is paired with WaitForFinish. A failed
' wait or parse after the erase returns False at once, leaving the controller erased and only
' partly restored. IsListening and IsBeamingNode test LocalRoot bits, Is_Battery_or_Non_Listener
' builds on IsListening, GetRoutingInfo returns routing bytes, and ResetNodes blanks existing
' LocalRoot entries.
Imports System.IO
Imports Scheduler
Imports System.Threading


Imports Zensys
Imports Zensys.ZWave
Imports Zensys.ZWave.Enums
Imports Zensys.ZWave.Devices
Imports Zensys.ZWave.CommandClasses

Imports ZWave_Company

Imports Microsoft.VisualBasic.Strings

Partial Friend Class ZWaveAPI

#Region "network and root"


#End Region

    Friend Function RestoreNodeInfoFromFile(ByVal fname As String, ByRef Res As ControllerFunction) As Boolean

        ' A missing Res returns False without logging anything, because there is nowhere to report
        ' status.
        If Res Is Nothing Then
            Return False
        End If

        Dim nKnownSlave(0 To 9) As Byte
        Dim strFull As String
        Dim sLine() As String
        Dim respFrame As Response_Frame_Object = Nothing
        Dim Res2 As Boolean
        Dim iLoop1 As Int32
        Dim nID As Byte
        Dim waitcnt As Byte
        Dim nStart As Int32
        Dim nStart2 As Int32
        Dim tmp() As String
        Dim i1 As Int32

        Dim fResult As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        fResult = New ZW_ConstantsEnums.ZW_Response_Frame_Keys

        ' With CTRL_MFG 22, only firmware 5.2, 5.4, 5.5 and 5.6 have memory offsets in the Sigma
        ' branches below, so any other version is rejected before the controller is touched. This
        ' exit writes to Status only and leaves ErrorString unset.
        If CTRL_MFG = 22 Then
            If CTRL_FWVersion = "5.2" Or CTRL_FWVersion = "5.4" Or CTRL_FWVersion = "5.5" Or CTRL_FWVersion = "5.6" Then
            Else
                Res.Status.Add("Unsupported version of UZB detected, only supports 5.2,5.4,5.5,5.6 version is " & CTRL_FWVersion & ". Contact Contoso support.")
                Res.Result = False
                Return False
            End If
        End If

        Util.LogInfo(": Restoring node information from the file " & fname & ". Please wait...", Nothing, "")
        Res.Status.Add("Restoring node information from the file " & fname & ". Please wait...")

        ' The restore continues only for a branded controller or when CTRL_IsInstaller is set;
        ' every other controller is refused before the file is read.
        If Me.IsHomeSeerBrandedController() Or CTRL_IsInstaller Then
        Else
            Res.ErrorString = "Controller is not supported for restore."
            Res.Result = False
            Return False
        End If

        Try
            strFull = My.Computer.FileSystem.ReadAllText(fname)
        Catch ex As Exception
            Res.ErrorString = "File error: " & ex.Message
            Res.Result = False
            Return False
        End Try

        ' Split uses CRLF, so a file saved with bare LF line endings stays as one element and
        ' fails the length check below. Stray LF characters left inside elements are removed again
        ' in the node loops.
        sLine = Split(strFull, vbNewLine)


        If sLine Is Nothing Then
            Res.ErrorString = "Error, the node information file appears empty."
            Res.Status.Add(Res.ErrorString)
            Res.Result = False
            Return False
        End If

        If sLine.Length < 2 Then
            Res.ErrorString = "Error, the node information file is incomplete."
            Res.Status.Add(Res.ErrorString)
            Res.Result = False
            Return False
        End If


        'now lets remove any funky things from the line that might have been put there by
        'the option for export which allows odd strings.

        Try
            ' Tabs are stripped from every line. Only lines containing a quote or a semicolon are
            ' passed through MidString for each delimiter and then trimmed, which cuts off
            ' trailing comment text added on export.
            For i1 = 0 To sLine.Length - 1
                If sLine(i1) Is Nothing Then Continue For
                sLine(i1) = Replace(sLine(i1), Chr(9), "")
                If sLine(i1) Is Nothing Then Continue For
                If Not String.IsNullOrEmpty(sLine(i1)) Then
                    If sLine(i1).Contains("'") Or sLine(i1).Contains(";") Then
                        sLine(i1) = Util.MidString(sLine(i1), 1, "'")
                        sLine(i1) = Util.MidString(sLine(i1), 1, ";")
                        sLine(i1) = sLine(i1).Trim
                    End If
                End If
            Next
        Catch ex As Exception
            Res.ErrorString = "Line error: " & ex.Message
            Res.Status.Add(Res.ErrorString)
            Res.Result = False
            Return False
        End Try

        'remove any blank elements from the array
        Dim alistString As New List(Of String)
        alistString.AddRange(sLine)
        Dim x As Integer = 0
        ' The index advances only when an element is kept, so a run of consecutive blank lines is
        ' removed completely instead of every second one being skipped.
        Do While x < alistString.Count
            If String.IsNullOrEmpty(alistString(x)) Then
                alistString.RemoveAt(x)
            Else
                x += 1
            End If
        Loop
        sLine = alistString.ToArray

        ' This check is repeated after blank removal, because a file with only blank lines besides
        ' one real line would otherwise reach the home-ID parse.
        If sLine.Length < 2 Then
            Res.ErrorString = "Error reading controller information from file - the file does not appear to be valid."
            Res.Status.Add(Res.ErrorString)
            Res.Result = False
            Return False
        End If


        Dim HomeIDbytes(0 To 3) As Byte
        Dim nKnownSlaveHomeID As Byte

        Try
            ' Each pair of hex characters becomes one byte in order. For example, "0A1B2C3D" gives
            ' 0A,1B,2C,3D. A shorter line throws, and the error is reported through the catch.
            HomeIDbytes(0) = Util.HexToByte(sLine(0).Substring(0, 2))
            HomeIDbytes(1) = Util.HexToByte(sLine(0).Substring(2, 2))
            HomeIDbytes(2) = Util.HexToByte(sLine(0).Substring(4, 2))
            HomeIDbytes(3) = Util.HexToByte(sLine(0).Substring(6, 2))

            nKnownSlaveHomeID = Convert.ToByte(sLine(1))
        Catch ex As Exception
            Res.ErrorString = "Error reading controller information from file - " & ex.Message
            Res.Status.Add(Res.ErrorString)
            Res.Result = False
            Return False
        End Try

        'first, erase the interface
        Util.LogWarning("Erasing the interface...", Nothing, "")
        Res.Status.Add("Erasing the interface...")

        ' The erase comes before any write, so once this succeeds a later failure leaves the
        ' controller without its previous network data.
        If EraseController(False, True, False, Res) = False Then
            Res.ErrorString = "Error sending ERASE CONTROLLER command to the interface."
            Res.Status.Add(Res.ErrorString)
            Res.Result = False
            Return False
        End If

        Util.LogInfo(": Erase complete - sending the network ID to the interface.", Nothing, "")
        Res.Status.Add("Erase complete - sending network ID to the controller...")
        Util.DoWait(5000)

        respFrame = Nothing

        Select Case CTRL_ChipType
            'remember that type=5 is what the library calls Sigma/Intel
            Case Zensys.ZWave.Enums.ChipTypes.SigmaIntel
                ' MemID is incremented before each FUNC_ID_MEMORY_PUT_BUFFER call in this method.
                MemID += 1
                Select Case CTRL_ChipType
                    Case Zensys.ZWave.Enums.ChipTypes.SigmaIntel
                        If CTRL_MFG = 30 Or CTRL_MFG = 0 Then nStart = 40904 'home id only 
                        If CTRL_MFG = 22 Then
                            If CTRL_FWVersion = "5.2" Then
                                nStart = 40385
                            Else
                                If CTRL_FWVersion = "5.4" Or CTRL_FWVersion = "5.5" Or CTRL_FWVersion = "5.6" Then
                                    nStart = 38920
                                End If
                            End If
                        End If 'home id only 
                    Case Else
                        nStart = 6408
                End Select
                fResult = FUNC_ID_MEMORY_PUT_BUFFER(CUShort(nStart), HomeIDbytes, False)
                Res2 = Me.WaitForFinish(fResult, "Put Buffer", False, False)
                If Res2 = False Then
                    Res.ErrorString = "Error saving Node information To Interface."
                    Res.Status.Add(Res.ErrorString)
                    Res.Result = False
                    Return False
                End If
            Case Else
                fResult = FUNC_ID_ZW_StoreHomeID(HomeIDbytes, nKnownSlaveHomeID)
                Res2 = Me.WaitForFinish(fResult, "RestoreNodeInfoFromFile", False, False)

                If Res2 = False Then
                    Res.ErrorString = "Error sending controller HomeID And Node information To Interface."
                    Res.Status.Add(Res.ErrorString)
                    Res.Result = False
                    Return False
                End If
        End Select

        ' The soft reset and InitProc run after the home ID is written and before any node record
        ' is written. The waits give the interface time to come back before it is addressed again.
        FUNC_ID_SERIAL_API_SOFT_RESET()
        Util.DoWait(6000)

        InitProc()

        Util.DoWait(3000)

        Res.OperationTime = Now

        If CTRL_ChipType = Zensys.ZWave.Enums.ChipTypes.SigmaIntel Then
            ' Node records start at index 2, after the home ID and the home-ID byte. Blank and
            ' LF-only entries are skipped instead of failing the parse.
            For iLoop1 = 2 To UBound(sLine)
                strFull = sLine(iLoop1)

                strFull = strFull.Replace(Chr(10), "")
                If strFull = "" Then Continue For
                tmp = strFull.Split(",")

                ' Sigma node records are 5 bytes, built from fields 1, 2, 3, 5 and 6; field 4 is
                ' not written on this path.
                Dim nKnownSlave3(0 To 4) As Byte

                Try
                    nID = Convert.ToByte(tmp(0))
                    If CTRL_ChipType = Zensys.ZWave.Enums.ChipTypes.SigmaIntel Then
                        If CTRL_MFG = 30 Or CTRL_MFG = 0 Then nStart2 = 41144

                        If CTRL_MFG = 22 Then
                            If CTRL_FWVersion = "5.2" Then
                                nStart2 = 40625
                            Else
                                If CTRL_FWVersion = "5.4" Or CTRL_FWVersion = "5.5" Or CTRL_FWVersion = "5.6" Then
                                    nStart2 = 39160
                                End If
                            End If
                        End If
                    Else
                        nStart2 = 6648
                    End If
                    Util.LogInfo(": Restoring node information for node " & nID.ToString & "...", Nothing, "")
                    Res.Status.Add("Restoring node information for node " & nID.ToString & "...")

                    ' For the controller's own node, the first byte is forced to 211 instead of
                    ' taking field 1 from the file.
                    If tmp(0) = Me.CTRL_Node Then
                        nKnownSlave3(0) = 211
                    Else
                        nKnownSlave3(0) = Convert.ToByte(tmp(1))
                    End If
                    nKnownSlave3(1) = Convert.ToByte(tmp(2))
                    nKnownSlave3(2) = Convert.ToByte(tmp(3))
                    nKnownSlave3(3) = Convert.ToByte(tmp(5))
                    nKnownSlave3(4) = Convert.ToByte(tmp(6))

                    fResult = Nothing

                    MemID += 1
                    ' Each node owns a 5-byte slot indexed from node 1. For example, with CTRL_MFG
                    ' 30 and node 3, the write goes to 41144 + (3 - 1) * 5 = 41154.
                    fResult = FUNC_ID_MEMORY_PUT_BUFFER(nStart2 + (nID - 1) * 5, nKnownSlave3, False)

                    Res2 = Me.WaitForFinish(fResult, "RestoreNodeInfoFromFile_2", False, False)

                    ' A failed write here stops the restore.
                    If Res2 = False Then
                        Res.ErrorString = "Error restoring node info for node " & nID.ToString & ". Transmit did not start or failed."
                        Res.Status.Add(Res.ErrorString)
                        Res.Result = False
                        Return False
                    End If

                    ' waitcnt counts successful node writes; nothing in this method reads it
                    ' afterwards.
                    waitcnt = waitcnt + 1
                Catch ex As Exception
                    ' A short record, such as one with fewer than seven fields, or a non-numeric
                    ' field throws here and aborts the whole restore. Util.Erl is included in the
                    ' message to show where it failed.
                    Res.ErrorString = "Error restoring node info (" & Util.Erl().ToString & "): " & ex.Message
                    Res.Status.Add(Res.ErrorString)
                    Res.Result = False
                    Return False
                End Try

                ' The 100 ms pause between nodes spaces out consecutive memory writes to the
                ' interface.
                Util.DoWait(100)
            Next

            If CTRL_ChipType = Zensys.ZWave.Enums.ChipTypes.SigmaIntel Then
                Dim ba(0 To 0) As Byte
                Try
                    ' nID still holds the node ID of the last record parsed, so this single byte
                    ' is taken from the final line of the file.
                    ba(0) = nID
                Catch ex As Exception

                End Try
                MemID += 1
                ' The same manufacturer and firmware branches as the home-ID write choose the
                ' address for this one-byte write. The result of the wait that follows is not
                ' checked.
                If CTRL_MFG = 30 Or CTRL_MFG = 0 Then fResult = FUNC_ID_MEMORY_PUT_BUFFER(50764, ba, False)
                If CTRL_MFG = 22 Then
                    If CTRL_FWVersion = "5.2" Then
                        fResult = FUNC_ID_MEMORY_PUT_BUFFER(50245, ba, False)
                    Else
                        If CTRL_FWVersion = "5.4" Or CTRL_FWVersion = "5.5" Or CTRL_FWVersion = "5.6" Then
                            fResult = FUNC_ID_MEMORY_PUT_BUFFER(48780, ba, False)
                        End If
                    End If 'checksum 
                End If 'checksum 
                Res2 = Me.WaitForFinish(fResult, "RestoreNodeInfoFromFile_2", False, False)
            End If

        Else

            ' for new method account for blank line at end of file and skip bad line
            For iLoop1 = 2 To UBound(sLine)
                strFull = sLine(iLoop1)
                strFull = strFull.Replace(Chr(10), "")
                If strFull = "" Then Continue For
                tmp = strFull.Split(",")

                ' Only indices 3 to 9 of this array are used: they hold the seven file fields in
                ' order, and field 0 is the node ID.
                Dim nKnownSlave3(0 To 9) As Byte

                Try
                    nKnownSlave3(3) = Convert.ToByte(tmp(0))

                    Util.LogInfo(": Restoring node information for node " & nKnownSlave3(3).ToString & "...", Nothing, "")
                    Res.Status.Add("Restoring node information for node " & nKnownSlave3(3).ToString & "...")

                    nKnownSlave3(4) = Convert.ToByte(tmp(1))
                    nKnownSlave3(5) = Convert.ToByte(tmp(2))
                    nKnownSlave3(6) = Convert.ToByte(tmp(3))
                    nKnownSlave3(7) = Convert.ToByte(tmp(4))
                    nKnownSlave3(8) = Convert.ToByte(tmp(5))
                    nKnownSlave3(9) = Convert.ToByte(tmp(6))

                    fResult = Nothing
                    ' All seven fields are passed in file order. A failed store stops the restore.
                    fResult = FUNC_ID_ZW_StoreNodeInfo(nKnownSlave3(3), nKnownSlave3(4), nKnownSlave3(5), nKnownSlave3(6), nKnownSlave3(7), nKnownSlave3(8), nKnownSlave3(9), True)
                    Res2 = Me.WaitForFinish(fResult, "RestoreNodeInfoFromFile_2", False, False)

                    If Res2 = False Then
                        Res.ErrorString = "Error restoring node info for node " & nKnownSlave3(3).ToString & ". Transmit did not start or failed."
                        Res.Status.Add(Res.ErrorString)
                        Res.Result = False
                        Return False
                    End If
                Catch ex As Exception
                    Res.ErrorString = "Error restoring node info (" & Util.Erl().ToString & "): " & ex.Message
                    Res.Status.Add(Res.ErrorString)
                    Res.Result = False
                    Return False
                End Try
                Util.DoWait(100)
            Next

        End If

        ' This settle delay runs after the last node write and before the final soft reset.
        Util.DoWait(4000)

        Util.LogInfo(": Node information has been successfully loaded - restarting the controller...", Nothing, "")
        Res.Status.Add("Node information has been successfully loaded - restarting the controller...")

        ' A second soft reset makes the controller start up on the restored data. The extra second
        ' after SOFT_RESET_TIME gives it more time before the capabilities query.
        FUNC_ID_SERIAL_API_SOFT_RESET()
        Util.DoWait(SOFT_RESET_TIME)

        Util.DoWait(1000)

        ' Capabilities are re-queried only for serial API version 4 or higher. The wait's result
        ' is ignored, so a failure here does not change the True return.
        If CTRL_SerialAPIVersion >= 4 Then
            Dim fResult2 As ZW_ConstantsEnums.ZW_Response_Frame_Keys
            fResult2 = New ZW_ConstantsEnums.ZW_Response_Frame_Keys
            fResult2 = FUNC_ID_SERIAL_API_GET_CAPABILITIES()
            Res2 = Me.WaitForFinish(fResult2, "RestoreNodeInfoFromFile", True, False)
        End If

        Util.LogInfo(": Restore of node information COMPLETE.", Nothing, "")
        Res.Status.Add("Restore of node information COMPLETE.")

        ' Res.Result is never set to True in this method, so callers must rely on the return
        ' value. A failed node write returns False before this point.
        Return True

    End Function


    ''' <summary>
    ''' Returns True when Capability has bit &amp;H80 set or Security has bit 32 or 64 set. For
    ''' example, Capability &amp;H53 with Security &amp;H20 is True through the 32 test. A missing
    ''' or non-existent root, or no matching bit, reaches End Function and returns the Boolean
    ''' default, False.
    ''' </summary>
    Friend Function IsListening(ByVal node_id As Byte) As Boolean
        If LocalRoot(node_id) Is Nothing Then Return False
        If LocalRoot(node_id).Exists = False Then Return False

        ' zwave simplified spec (SDS 10243.pdf) says bits 5&6 indicate sleeping or beaming
        If (LocalRoot(node_id).Capability And &H80) <> 0 Then Return True

        If (LocalRoot(node_id).Security And 32) = 32 Then Return True
        If (LocalRoot(node_id).Security And 64) = 64 Then Return True

    End Function


    ''' <summary>
    ''' Same Security tests as IsListening but without the Capability bit, so a node that only has
    ''' &amp;H80 set reports False here.
    ''' </summary>
    Friend Function IsBeamingNode(ByVal node_id As Byte) As Boolean
        If LocalRoot(node_id) Is Nothing Then Return False
        If LocalRoot(node_id).Exists = False Then Return False

        ' zwave simplified spec (SDS 10243.pdf) says bits 5&6 indicate sleeping or beaming

        If (LocalRoot(node_id).Security And 32) = 32 Then Return True
        If (LocalRoot(node_id).Security And 64) = 64 Then Return True
    End Function

    ''' <summary>
    ''' The order of checks decides the answer. Node 255 is False, an invalid ID is True, and no
    ''' network yet is False. A missing root or a failed IsListening is True. For an existing root,
    ''' the device's IgnorantNonListener flag wins, then command classes decide. A root that is
    ''' present but not marked Exists is True.
    ''' </summary>
    Private Function Is_Battery_or_Non_Listener(ByVal Node_ID As Integer) As Boolean

        'this function is primarily used by the network move function and the delete failed nodes function.
        'it is used to prevent time elapsing trying to send to something that is not listening.

        If Node_ID = 255 Then Return False ' not a valid node id

        'if node id is invalid return true
        If ZWave_Utils.InvalidNode(Node_ID) Then Return True

        'if the network has not been discovered yet
        Dim MyNet As clsZWNetwork_V3dot0 = Nothing
        Try
            ' Reading MyNetwork is wrapped so that an exception is treated the same as no network,
            ' returning False.
            MyNet = MyNetwork
        Catch ex As Exception
            MyNet = Nothing
        End Try
        If MyNet Is Nothing Then Return False


        'if there is no root for the node in our database then assume listening (better ping)

        If LocalRoot(Node_ID) Is Nothing Then Return True

        ' This runs before the Exists check; IsListening already returns False for a missing or
        ' non-existent root.
        If IsListening(CByte(Node_ID)) = False Then Return True

        If LocalRoot(Node_ID).Exists Then

            Dim tmpDev As clsZWaveDevice = Nothing

            If MyNetwork() Is Nothing Then Return False
            If MyNetwork().gZWave Is Nothing = False Then

                Try
                    ' A lookup failure is treated as no device, so the IgnorantNonListener
                    ' override is skipped and the command-class checks decide.
                    tmpDev = MyNetwork.gZWave.Find_Root_Device_Using_ZWave_NodeID(CByte(Node_ID))
                Catch ex As Exception
                    tmpDev = Nothing
                End Try

                If tmpDev Is Nothing = False AndAlso tmpDev.ZWData Is Nothing = False Then
                    If tmpDev.ZWRoot.IgnorantNonListener = True Then Return True
                End If

            End If

            'don't act on non listening devices
            If (MyNetwork.Classes_Present(CByte(Node_ID))) = False Then Return False

            If (MyNetwork.Classes_Supported(CByte(Node_ID))) Is Nothing Then Return False
            If (MyNetwork.Classes_Supported(CByte(Node_ID))).Length < 1 Then Return False
            For i As Integer = 0 To (MyNetwork.Classes_Supported(CByte(Node_ID))).Length - 1
                ' Only when BASIC is among the supported classes does Security decide. An exact
                ' value of &H40 gives False, any other value gives True, and no BASIC entry falls
                ' through to False.
                If (MyNetwork.Classes_Supported(CByte(Node_ID))(i)) = (CommandClasses.Types.BASIC) Then
                    'this is a really bad way to find out if it is a listener
                    If (LocalRoot(Node_ID).Security = &H40) Then Return False
                    Return True
                End If
            Next

        Else
            Return True
        End If
        Return False

    End Function


    Friend Function IsZTroller() As Boolean
        ' True only for manufacturer codes 12 and 30.
        If CTRL_MFG = 12 Or CTRL_MFG = 30 Then Return True
        Return False
    End Function


    ''' <summary>
    ''' Returns routing bytes for NodeID, or Nothing when the API is not fully initialised, the node
    ''' is invalid, the request or wait fails, or the reply is too short. Every failure is reported
    ''' as Nothing, never as an exception.
    ''' </summary>
    Friend Function GetRoutingInfo(ByVal NodeID As Byte, ByVal RemoveNonRepeatingNodes As Boolean, ByVal RemoveBadRoutes As Boolean, ByVal Remove9600Nodes As Boolean) As Byte()

        If InitFull = False Then Return Nothing
        If InvalidNode(NodeID) Then Return Nothing

        Dim fResult As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim AppType As Response_Frame_Object = Nothing
        Dim Res2 As Boolean

        'note that remove nonrepeating nodes should be false for portable usage
        'At connection the portable should be set the mask for node 232 at 0  (79 in non-zero based) index,
        'in other words "0" includes the portable and "2" excludes it.
        Try
            fResult = FUNC_ID_ZW_GetRoutingInfo(NodeID, RemoveNonRepeatingNodes, RemoveBadRoutes, Remove9600Nodes, False)

            ' WaitForFinish runs only when the returned FuncID is a defined FUNC value, so an
            ' unsent request goes straight to Nothing.
            If System.Enum.IsDefined(GetType(Zensys.ZWave.Enums.FUNC), fResult.FuncID) Then

                Res2 = WaitForFinish(fResult, "GetRoutingInfo", True, False)
                AppType = Response(fResult)
                ' The frame must exceed 31 bytes so that indices 3 to 31, read below, exist.
                If Res2 AndAlso AppType IsNot Nothing AndAlso AppType.Frame IsNot Nothing AndAlso AppType.Frame.Length > 31 Then

                    'for the future....The one way comms code attaches the statusbytes in the response frame.
                    'but since this option is largely unsupportable in DOTNET code, there is no followup added 
                    'to the Response object for the routeinfo.
                    'So this code just processes the response for the standard ZWave/Zensys code.
                    If AppType.StatusBytes IsNot Nothing AndAlso AppType.StatusBytes.Length > 28 Then
                        Return AppType.StatusBytes
                    Else
                        Try
                            ' The array has 30 elements but the loop fills only 0 to 28, so rt(29)
                            ' stays 0. For example, a 32-byte frame copies Frame(3) through
                            ' Frame(31) into rt(0) through rt(28).
                            Dim rt(0 To 29) As Byte
                            For x As Integer = 0 To 28
                                rt(x) = AppType.Frame(x + 3)
                            Next
                            Return rt
                        Catch ex As Exception
                            If gDebugLog Then Util.LogDebug("Exception processing response object bytes for GET_ROUTING_INFO on node " & NodeID.ToString & ": " & ex.Message, Nothing, "")
                            Return Nothing
                        End Try
                    End If
                End If
            End If
            Return Nothing
        Catch ex As ThreadAbortException
            Return Nothing
        Catch ex As Exception
            Util.LogError("Z-Wave GetRoutingInfo_NonQueued (Node " & NodeID.ToString & ") experienced an error and did not succeed: " & ex.Message, Nothing, "")
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Visits node IDs 1 to &amp;HE8 (232). Only entries that already exist are replaced, each with
    ''' a fresh root built from the same zeroed 4-byte array and marked as not existing. Entries
    ''' that are Nothing stay Nothing.
    ''' </summary>
    Private Sub ResetNodes()
        Dim pCounter As Byte

        Dim tmpBits As Byte() = New Byte(0 To 3) {}
        For pCounter = 1 To &HE8
            ' we skip the first element because index zero does not represent a valid node
            If LocalRoot(pCounter) Is Nothing Then Continue For
            LocalRoot(pCounter) = New clsZWaveRoot_3dot0(pCounter, tmpBits)
            LocalRoot(pCounter).Exists = False
        Next

    End Sub

End Class

' Stands in for a Z-NET Z-Wave controller (Serial API over TCP): one simulated node of the network
' and what it answers to the application commands the host sends it through ZW_SEND_DATA.

Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO

''' <summary>A node of the simulated network: identity, version and its firmware update session.</summary>
Partial Friend Class SimNode
    Public Id As Integer
    Public Mfg As Integer
    Public ProdType As Integer
    Public ProdId As Integer
    Public AppMajor As Integer
    Public AppMinor As Integer
    Public FwId As Integer
    ''' <summary>Firmware id an update request must name (FwId unless the spec gives "reported/accepted").</summary>
    Public FwIdAccepted As Integer
    Public FwUpdate As Boolean
    Public IsController As Boolean
    ''' <summary>The spec's words after the seventh field (controller and others), lower case.</summary>
    Public Options As New HashSet(Of String)
    ''' <summary>CRC-16 of the firmware the node runs (the image received last, else of nothing).</summary>
    Public FwChecksum As Integer = &H1D0F
    ''' <summary>Last working route: four repeaters (0 = none, so direct) and the speed (3 = 100 kbit/s).</summary>
    Public LastRoute As Byte() = {0, 0, 0, 0, 3}

    ' Firmware update session (one at a time; a new request starts a new one).
    Private fwSession As Integer
    Private fwActive As Boolean
    Private fwCrc As Integer
    Private fwNext As Integer
    Private fwTries As Integer
    Private fwAwait As Integer
    Private fwImage As MemoryStream

    ''' <summary>
    ''' Parses "id,mfg,type,prodid,major.minor,fwid,fw[,controller]"; mfg/type/prodid/fwid in hex. fwid may be
    ''' "reported/accepted": the MD report names the first, update requests must name the second (else refused).
    ''' </summary>
    Public Shared Function Parse(spec As String) As SimNode
        Dim p = spec.Split(","c)
        If p.Length < 7 Then Throw New ArgumentException("node spec needs 7 fields: id,mfg,type,prodid,major.minor,fwid,fw[,controller]: " & spec)
        Dim n As New SimNode
        n.Id = Integer.Parse(p(0).Trim)
        n.Mfg = Hx(p(1)) : n.ProdType = Hx(p(2)) : n.ProdId = Hx(p(3))
        Dim v = p(4).Trim.Split("."c)
        n.AppMajor = Integer.Parse(v(0)) : n.AppMinor = If(v.Length > 1, Integer.Parse(v(1)), 0)
        Dim fw = p(5).Split("/"c)
        n.FwId = Hx(fw(0)) : n.FwIdAccepted = Hx(fw(fw.Length - 1))
        n.FwUpdate = (p(6).Trim = "1" OrElse p(6).Trim.ToLower = "true")
        n.IsController = (p.Length > 7 AndAlso p(7).Trim.ToLower.StartsWith("c"))
        n.Options.UnionWith(p.Skip(7).Select(Function(o) o.Trim.ToLower))
        Return n
    End Function

    Private Shared Function Hx(s As String) As Integer
        s = s.Trim
        If s.ToLower.StartsWith("0x") Then s = s.Substring(2)
        Return Integer.Parse(s, NumberStyles.HexNumber)
    End Function

    Public Function Clone(newId As Integer) As SimNode
        Dim n = DirectCast(MemberwiseClone(), SimNode)
        n.Id = newId : n.fwActive = False : n.fwImage = Nothing
        n.NewlyIncluded()
        Return n
    End Function

    Public Overrides Function ToString() As String
        Return String.Format("{0} mfg={1:X4} type={2:X4} id={3:X4} version={4}.{5} fwid={6:X4} fw={7} kind={8} checksum={9:X4}",
                             Id, Mfg, ProdType, ProdId, AppMajor, AppMinor, FwId, If(FwUpdate, 1, 0), If(IsController, "controller", "slave"), FwChecksum)
    End Function

    ''' <summary>ZW_GET_NODE_PROTOCOL_INFO: capability, security, reserved, basic, generic, specific.</summary>
    Public Function ProtocolInfo() As Byte()
        If IsController Then Return New Byte() {&HD3, &H9C, &H1, &H2, &H2, &H1}
        Return New Byte() {&HD3, &H16, &H1, &H4, If(SwitchClass() = &H26, &H11, &H10), &H1}
    End Function

    ''' <summary>Node information frame: basic, generic, specific, supported command classes.</summary>
    Public Function NodeInfo() As Byte()
        Dim l As New List(Of Byte)
        Dim pi = ProtocolInfo()
        l.AddRange(New Byte() {pi(3), pi(4), pi(5), &H5E, &H86, &H72})
        If FwUpdate Then l.Add(&H7A)
        l.AddRange(New Byte() {&H70, &H85}) ' Configuration, Association (SimNode.Config.vb)
        l.AddRange(SceneClasses)
        If Secure Then l.Add(&H98)
        Return l.ToArray
    End Function

    ''' <summary>Version of each command class the node supports (0 = not supported).</summary>
    Private Function ClassVersion(cc As Integer) As Byte
        Select Case cc
            Case &H5E, &H72, &H86 : Return 2
            Case &H20 : Return 1
            Case &H7A : Return CByte(If(FwUpdate, 3, 0))
            Case &H70 : Return 1
            Case &H85 : Return 2
            Case &H25, &H26, &H2B, &H2C : Return CByte(If(SceneClasses.Contains(CByte(cc)), 1, 0))
            Case &H98 : Return CByte(If(Secure, 1, 0))
        End Select
        Return 0
    End Function

    ''' <summary>Handles one command the host sent to this node; replies go through Program.SendFromNode.</summary>
    Public Sub Receive(cmd As Byte())
        If cmd.Length < 2 Then Return ' NOP and the like: the ACK was all
        If Not PassOn(cmd) Then Return
        If SceneCommand(cmd) Then Return
        Dim cc = cmd(0), c = cmd(1)
        Select Case cc
            Case &H20
                If c = 2 Then Reply(&H20, 3, 0)
            Case &H5E
                If c = 1 Then Reply(&H5E, 2, 2, If(IsController, 0, 5), If(IsController, 2, 0), 0, If(IsController, 1, 6), 0, If(IsController, 1, 6))
            Case &H72
                If c = 4 Then Reply(&H72, 5, Mfg >> 8, Mfg And 255, ProdType >> 8, ProdType And 255, ProdId >> 8, ProdId And 255)
            Case &H86
                If c = &H11 Then
                    Reply(&H86, &H12, 3, 4, &H3D, AppMajor, AppMinor, 1, 0)
                ElseIf c = &H13 AndAlso cmd.Length > 2 Then
                    Reply(&H86, &H14, cmd(2), ClassVersion(cmd(2)))
                End If
            Case &H7A
                If FwUpdate Then Firmware(cmd)
            Case &H70 : Configuration(cmd)
            Case &H85 : Association(cmd)
        End Select
    End Sub

    Private Sub Reply(ParamArray b() As Integer)
        Dim f = Array.ConvertAll(b, Function(x) CByte(x And 255))
        If replySecure Then SendSecure(f) Else Program.SendFromNode(Id, f)
    End Sub

    Private Sub Firmware(cmd As Byte())
        Select Case cmd(1)
            Case &H1 ' FIRMWARE_MD_GET: a version 3 report, upgradable, no other targets, fragments up to 40 bytes
                Reply(&H7A, 2, Mfg >> 8, Mfg And 255, FwId >> 8, FwId And 255, FwChecksum >> 8, FwChecksum And 255, &HFF, 0, 0, 40)
            Case &H3 ' FIRMWARE_UPDATE_MD_REQUEST_GET: mfg, firmware id, checksum of the new image
                If cmd.Length < 8 Then Return
                Dim m = cmd(2) * 256 + cmd(3), f = cmd(4) * 256 + cmd(5)
                fwSession += 1
                If m <> Mfg OrElse f <> FwIdAccepted Then
                    Program.Log(String.Format("node {0}: update request refused (mfg {1:X4} fwid {2:X4}, mine {3:X4} {4:X4})", Id, m, f, Mfg, FwIdAccepted))
                    fwActive = False
                    Reply(&H7A, 4, 0)
                    Return
                End If
                fwCrc = cmd(6) * 256 + cmd(7)
                fwActive = True : fwNext = 1 : fwTries = 0 : fwImage = New MemoryStream
                Program.Log(String.Format("node {0}: update request accepted, image CRC {1:X4}", Id, fwCrc))
                Reply(&H7A, 4, &HFF)
                RequestFragment(fwNext)
            Case &H6 ' FIRMWARE_UPDATE_MD_REPORT: RPT_H RPT_L data... CRC_H CRC_L
                If Not fwActive OrElse cmd.Length < 6 Then Return
                Dim last = (cmd(2) And &H80) <> 0
                Dim n = (cmd(2) And &H7F) * 256 + cmd(3)
                If n <> fwNext Then
                    Program.Log(String.Format("node {0}: fragment {1} ignored, waiting for {2}", Id, n, fwNext))
                    Return
                End If
                Dim crc = Crc16(cmd, 0, cmd.Length - 2)
                If crc <> cmd(cmd.Length - 2) * 256 + cmd(cmd.Length - 1) Then
                    Program.Log(String.Format("node {0}: fragment {1} CRC error", Id, n))
                    Retry()
                    Return
                End If
                fwImage.Write(cmd, 4, cmd.Length - 6)
                fwTries = 0
                Program.Log(String.Format("node {0}: fragment {1} ok, {2} bytes ({3} so far){4}", Id, n, cmd.Length - 6, fwImage.Length, If(last, ", last", "")))
                If last Then
                    Finish()
                Else
                    fwNext = n + 1
                    RequestFragment(fwNext)
                End If
        End Select
    End Sub

    ''' <summary>FIRMWARE_UPDATE_MD_GET for one report; re-requested when no fragment comes in time.</summary>
    Private Sub RequestFragment(n As Integer)
        fwAwait += 1
        Dim mine = fwAwait, sess = fwSession
        Reply(&H7A, 5, 1, (n >> 8) And &H7F, n And 255)
        Program.Schedule(Program.FragmentTimeoutMs, Sub()
                                                         If fwActive AndAlso sess = fwSession AndAlso mine = fwAwait Then
                                                             Program.Log(String.Format("node {0}: no fragment {1} within {2} ms", Id, fwNext, Program.FragmentTimeoutMs))
                                                             Retry()
                                                         End If
                                                     End Sub)
    End Sub

    Private Sub Retry()
        fwTries += 1
        If fwTries > 2 Then
            Program.Log(String.Format("node {0}: update given up at fragment {1}", Id, fwNext))
            fwActive = False
            Reply(&H7A, 7, 1) ' unable to receive
            Return
        End If
        RequestFragment(fwNext)
    End Sub

    Private Sub Finish()
        fwActive = False
        Dim img = fwImage.ToArray
        Dim crc = Crc16(img, 0, img.Length)
        Program.SaveImage(Id, img)
        If crc <> fwCrc Then
            Program.Log(String.Format("node {0}: image CRC {1:X4} <> requested {2:X4}, {3} bytes: not stored", Id, crc, fwCrc, img.Length))
            Reply(&H7A, 7, 0) ' unable to receive without checksum error
            Return
        End If
        FwChecksum = crc
        ' New application version: the old minor plus one (255 carries into the major).
        AppMinor += 1
        If AppMinor > 255 Then AppMinor = 0 : AppMajor += 1
        Program.Log(String.Format("node {0}: image of {1} bytes stored, CRC {2:X4}, now version {3}.{4}", Id, img.Length, crc, AppMajor, AppMinor))
        Reply(&H7A, 7, &HFF)
        Program.StateChanged()
    End Sub

    ''' <summary>CRC-CCITT, polynomial 0x1021, start 0x1D0F.</summary>
    Public Shared Function Crc16(data As Byte(), start As Integer, count As Integer) As Integer
        Dim crc = &H1D0F
        For i = start To start + count - 1
            crc = crc Xor (CInt(data(i)) << 8)
            For b = 1 To 8
                If (crc And &H8000) <> 0 Then crc = ((crc << 1) Xor &H1021) And &HFFFF Else crc = (crc << 1) And &HFFFF
            Next
        Next
        Return crc
    End Function
End Class

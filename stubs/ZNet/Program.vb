' Stands in for a Z-NET Z-Wave controller (Serial API over TCP): listens on 127.0.0.1, answers the
' Serial API frames of a primary (or, after learn mode, secondary) controller and plays its nodes.

Imports System.Collections.Concurrent
Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Threading.Tasks

Friend Module Program
    ' Controller state (changed only on the worker thread).
    Friend HomeId As UInteger = &HDEADBEEFUI
    Friend OwnId As Integer = 1
    Friend Caps As Byte = &H18          ' IS_REAL_PRIMARY | IS_SUC
    Friend SucId As Integer = 1
    Friend Nodes As New SortedDictionary(Of Integer, SimNode)

    ' Settings from the command line.
    Private Port As Integer = 2001
    Friend AddKind As SimNode
    Friend RemoveId As Integer
    Private JoinHome As UInteger = &HC0FFEE01UI
    Private JoinNodes As New List(Of SimNode)
    Friend FailNext As Boolean
    Private ImageDir As String
    Private StateFile As String
    Private NifDelayMs As Integer
    Friend FragmentTimeoutMs As Integer = 20000

    ' Controller function in progress: 0 none, else its function id (4A, 4B, 50).
    Friend Busy As Integer
    Friend BusyCb As Byte
    Friend BusyGen As Integer
    Friend AddedId As Integer

    Private ReadOnly Work As New BlockingCollection(Of Action)
    Private ReadOnly SendLock As New Object
    Private Conn As NetworkStream
    Private Rnd As New Random

    Public Function Main(args As String()) As Integer
        Try
            ParseArgs(args)
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
            Console.Error.WriteLine("usage: ZNet.exe [--port N] [--nodes FILE] [--node SPEC]... [--home HEX] [--add-node SPEC] [--remove-node N]" &
                                    " [--join-home HEX] [--join-node SPEC]... [--fail-next] [--image-dir DIR] [--state FILE] [--nif-delay MS] [--fragment-timeout MS]" &
                                    "   SPEC = id,mfg,type,prodid,major.minor,fwid,fw[,controller][,secure][,switch|,dimmer] (hex mfg/type/prodid/fwid, fw 1/0; fwid may be reported/accepted)" &
                                    "   input lines (redirected): fail N = node N no longer answers, garble N = a byte of node N's next encapsulated frame changed")
            Return 2
        End Try
        Dim worker As New Thread(AddressOf WorkLoop) With {.IsBackground = True}
        worker.Start()
        ReadCommands()
        Dim listener As New TcpListener(IPAddress.Loopback, Port)
        listener.Start()
        Log(String.Format("listening on 127.0.0.1:{0}, home id {1:X8}, controller node {2}", Port, HomeId, OwnId))
        For Each n In Nodes.Values
            Log("node " & n.ToString)
        Next
        StateChanged()
        Do
            Dim client = listener.AcceptTcpClient()
            client.NoDelay = True
            Log("connection from " & client.Client.RemoteEndPoint.ToString)
            Dim t As New Thread(Sub() ReadLoop(client)) With {.IsBackground = True}
            t.Start()
        Loop
    End Function

    Private Sub ParseArgs(args As String())
        Dim nodeSpecs As New List(Of String)
        Dim i = 0
        Dim nextArg = Function() As String
                          i += 1
                          If i >= args.Length Then Throw New ArgumentException("missing value after " & args(i - 1))
                          Return args(i)
                      End Function
        While i < args.Length
            Select Case args(i).ToLower
                Case "--port" : Port = Integer.Parse(nextArg())
                Case "--node" : nodeSpecs.Add(nextArg())
                Case "--nodes"
                    For Each line In File.ReadAllLines(nextArg())
                        Dim s = line.Split("#"c)(0).Trim
                        If s <> "" Then nodeSpecs.Add(s)
                    Next
                Case "--home" : HomeId = UInteger.Parse(nextArg(), NumberStyles.HexNumber)
                Case "--add-node" : AddKind = SimNode.Parse(nextArg())
                Case "--remove-node" : RemoveId = Integer.Parse(nextArg())
                Case "--join-home" : JoinHome = UInteger.Parse(nextArg(), NumberStyles.HexNumber)
                Case "--join-node" : JoinNodes.Add(SimNode.Parse(nextArg()))
                Case "--fail-next" : FailNext = True
                Case "--image-dir" : ImageDir = nextArg()
                Case "--state" : StateFile = nextArg()
                Case "--nif-delay" : NifDelayMs = Integer.Parse(nextArg())
                Case "--fragment-timeout" : FragmentTimeoutMs = Integer.Parse(nextArg())
                Case Else : Throw New ArgumentException("unknown argument " & args(i))
            End Select
            i += 1
        End While
        If nodeSpecs.Count = 0 Then nodeSpecs.AddRange({"2,0086,0003,0062,1.2,0001,1", "3,0086,0003,0062,1.2,0001,1"})
        Nodes.Add(OwnId, SelfNode(OwnId))
        For Each s In nodeSpecs
            Dim n = SimNode.Parse(s)
            If n.Id < 1 OrElse n.Id > 232 OrElse Nodes.ContainsKey(n.Id) Then Throw New ArgumentException("bad or repeated node id in " & s)
            Nodes.Add(n.Id, n)
        Next
        If AddKind Is Nothing Then AddKind = SimNode.Parse("0,0086,0003,0062,1.2,0001,1")
        If JoinNodes.Count = 0 Then
            JoinNodes.Add(SimNode.Parse("1,0086,0002,0001,2.1,0000,0,controller"))
            JoinNodes.Add(SimNode.Parse("2,010F,0600,1000,3.2,0002,1"))
        End If
    End Sub

    Friend Function SelfNode(id As Integer) As SimNode
        Return SimNode.Parse(id & ",0000,0001,0001,4.54,0000,0,controller")
    End Function

#Region "Transport"
    ''' <summary>Reads host frames, ACKs each and hands it to the worker; skips stray ACK/NAK/CAN and noise.</summary>
    Private Sub ReadLoop(client As TcpClient)
        Dim s = client.GetStream()
        SyncLock SendLock
            Conn = s
        End SyncLock
        Try
            Do
                Dim b = s.ReadByte()
                If b < 0 Then Exit Do
                If b <> 1 Then Continue Do
                Dim len = s.ReadByte()
                If len < 3 Then Continue Do
                Dim f(len) As Byte
                f(0) = CByte(len)
                Dim got = 0
                While got < len
                    Dim r = s.Read(f, 1 + got, len - got)
                    If r <= 0 Then Exit Do
                    got += r
                End While
                Dim chk As Byte = &HFF
                For k = 0 To len - 1
                    chk = chk Xor f(k)
                Next
                ' A frame with a bad checksum is dropped here without any reply. A Serial API
                ' controller answers such a frame with NAK (0x15) so that the host sends it again,
                ' so in this stub the host only notices the loss through its own timeout.
                If chk <> f(len) Then
                    Log("<< bad checksum, dropped: " & Hex(f))
                    Continue Do
                End If
                SyncLock SendLock
                    s.Write({6}, 0, 1)
                End SyncLock
                Log("<< " & Hex(f))
                ' Payload after LEN TYPE FUNC, without the checksum.
                Dim func = f(2)
                Dim p(len - 4) As Byte
                Array.Copy(f, 3, p, 0, len - 3)
                Work.Add(Sub() HandleFrame(func, p))
            Loop
        Catch ex As Exception
            Log("connection: " & ex.Message)
        End Try
        SyncLock SendLock
            If Conn Is s Then Conn = Nothing
        End SyncLock
        client.Close()
        Log("connection closed")
    End Sub

    Private Sub WorkLoop()
        For Each a In Work.GetConsumingEnumerable()
            Try
                a()
            Catch ex As Exception
                Log("error: " & ex.ToString)
            End Try
        Next
    End Sub

    ''' <summary>Runs an action on the worker thread after a delay.</summary>
    Friend Sub Schedule(ms As Integer, a As Action)
        Task.Delay(ms).ContinueWith(Sub(t) Work.Add(a))
    End Sub

    ''' <summary>
    ''' Each frame is written once, and nothing waits for the host's ACK. A Serial API controller
    ''' waits for that ACK and sends the frame again after a NAK or a timeout, so a frame the host
    ''' misses here is not resent.
    ''' </summary>
    Private Sub Send(type As Byte, func As Byte, ParamArray payload() As Byte)
        Dim f(payload.Length + 4) As Byte
        f(0) = 1 : f(1) = CByte(payload.Length + 3) : f(2) = type : f(3) = func
        payload.CopyTo(f, 4)
        Dim chk As Byte = &HFF
        For k = 1 To f.Length - 2
            chk = chk Xor f(k)
        Next
        f(f.Length - 1) = chk
        SyncLock SendLock
            If Conn Is Nothing Then
                Log("(no connection) not sent: " & Hex(f))
                Return
            End If
            Try
                Conn.Write(f, 0, f.Length)
                Log(">> " & Hex(f))
            Catch ex As Exception
                Log("send failed: " & ex.Message)
            End Try
        End SyncLock
    End Sub

    Friend Sub Res(func As Byte, ParamArray payload() As Byte)
        Send(1, func, payload)
    End Sub

    Friend Sub Req(func As Byte, ParamArray payload() As Byte)
        Send(0, func, payload)
    End Sub

    Private Function B(ParamArray v() As Integer) As Byte()
        Return Array.ConvertAll(v, Function(x) CByte(x And 255))
    End Function

    ''' <summary>APPLICATION_COMMAND_HANDLER (0x04) from a node: rx status, source, length, command.</summary>
    Friend Sub SendFromNode(node As Integer, cmd As Byte())
        Dim p As New List(Of Byte) From {0, CByte(node), CByte(cmd.Length)}
        p.AddRange(cmd)
        Req(4, p.ToArray)
    End Sub
#End Region

#Region "Serial API functions"
    Private Sub HandleFrame(func As Byte, p As Byte())
        Select Case func
            Case &H2 : InitData()
            Case &H3 : ' SERIAL_API_APPL_NODE_INFORMATION: no reply
            Case &H5 : Res(5, Caps)
            Case &H7 : Capabilities()
            Case &H8 : SoftReset()
            Case &H13 : SendData(p)
            Case &H14 : Multicast(p)
            Case &H15
                ' The version string and the library type byte that follows it are fixed in this
                ' stub, whatever the host or the simulated network; a real controller reports
                ' those of its own firmware.
                Dim v = Encoding.ASCII.GetBytes("Z-Wave 4.54" & ChrW(0))
                Res(&H15, v.Concat({CByte(1)}).ToArray)
            Case &H16 : ' SEND_DATA_ABORT: nothing in flight to abort
            Case &H17 : Res(&H17, 1)
            Case &HBA : Res(&HBA, 0)
            Case &H20 : Res(&H20, B(CInt(HomeId >> 24), CInt((HomeId >> 16) And 255), CInt((HomeId >> 8) And 255), CInt(HomeId And 255), OwnId))
            Case &H24 : PutBuffer(p)
            Case &H41
                Dim n As SimNode = Nothing
                If p.Length > 0 AndAlso Nodes.TryGetValue(p(0), n) Then Res(&H41, n.ProtocolInfo) Else Res(&H41, 0, 0, 0, 0, 0, 0)
            Case &H42 : LeaveBehind() : SetDefault(p)
            Case &H46, &H47, &H51, &H55 : Routes(func, p)
            Case &H48 : NeighbourUpdate(p)
            Case &H4A : AddNode(p)
            Case &H4B : RemoveNode(p)
            Case &H4D : ControllerChange(p)
            Case &H50 : LearnMode(p)
            Case &H54
                If p.Length >= 5 AndAlso (Caps And 1) = 0 Then
                    SucId = If(p(1) <> 0, p(0), 0)
                    Res(&H54, 1)
                    If p(0) <> OwnId AndAlso p(4) <> 0 Then Req(&H54, p(4), 5)
                Else
                    Res(&H54, 0)
                End If
            Case &H56 : Res(&H56, CByte(SucId))
            Case &H60 : RequestNodeInfo(p)
            Case &H61 : RemoveFailed(p)
            Case &H62 : Res(&H62, CByte(If(p.Length > 0 AndAlso Failed.Contains(p(0)), 1, 0)))
            Case &H63 : ReplaceFailed(p)
            Case &H80 : Neighbours(p)
            Case &H92, &H93 : LastRoute(func, p)
            Case Else : Log(String.Format("function {0:X2} not supported, ignored", func))
        End Select
    End Sub

    ''' <summary>A 29-byte node mask (bit n-1 for node n).</summary>
    Friend Function NodeMask(ids As IEnumerable(Of Integer)) As Byte()
        Dim mask(28) As Byte
        For Each id In ids
            mask((id - 1) \ 8) = mask((id - 1) \ 8) Or CByte(1 << ((id - 1) Mod 8))
        Next
        Return mask
    End Function

    ''' <summary>GET ROUTING INFO (80): the neighbours of a node; every simulated node is in range of every other.</summary>
    Private Sub Neighbours(p As Byte())
        ' Only the node id in the first payload byte is read. The flags that a GET ROUTING INFO
        ' request carries after it, for leaving out bad routes and non-repeating nodes, are
        ' ignored in this stub, so the mask never changes with them.
        Dim known = p.Length > 0 AndAlso Nodes.ContainsKey(p(0))
        Res(&H80, NodeMask(If(known, Nodes.Keys.Where(Function(id) id <> p(0)), Enumerable.Empty(Of Integer))))
    End Sub

    ''' <summary>REQUEST NODE NEIGHBOR UPDATE (48): node, callback id; callbacks STARTED (21), then DONE (22) or FAILED (23).</summary>
    Private Sub NeighbourUpdate(p As Byte())
        If p.Length < 2 Then Return
        Dim ok = Nodes.ContainsKey(p(0)) AndAlso Not Failed.Contains(p(0))
        Log(String.Format("neighbour update of node {0}: {1}", p(0), If(ok, "done", "failed, no such node or a failed one")))
        Req(&H48, p(1), &H21)
        Schedule(200, Sub() Req(&H48, p(1), CByte(If(ok, &H22, &H23))))
    End Sub

    Private Sub InitData()
        Dim mask = NodeMask(Nodes.Keys)
        Dim cap = If((Caps And 1) <> 0, 4, 0) Or If((Caps And &H10) <> 0, 8, 0)
        Dim p As New List(Of Byte) From {5, CByte(cap), 29}
        p.AddRange(mask)
        p.AddRange({CByte(5), CByte(0)})  ' chip type ZW050x, version 0
        Res(2, p.ToArray)
    End Sub

    ''' <summary>The functions this stand-in implements, as the 32-byte bitmap of SERIAL_API_GET_CAPABILITIES.</summary>
    Private Sub Capabilities()
        Dim bm(31) As Byte
        For Each f In {&H2, &H3, &H5, &H7, &H8, &H13, &H14, &H15, &H16, &H17, &H20, &H24, &H41, &H42, &H46, &H47, &H48, &H4A, &H4B, &H4D, &H50, &H51, &H54, &H55, &H56, &H60, &H61, &H62, &H63, &H80, &H92, &H93, &HBA}
            bm((f - 1) \ 8) = bm((f - 1) \ 8) Or CByte(1 << ((f - 1) Mod 8))
        Next
        Res(7, B(1, 0, 0, 0, 0, 1, 0, 1).Concat(bm).ToArray)
    End Sub

    Private Sub SendData(p As Byte())
        ' NODE DLEN data... TXOPT CBID
        If p.Length < 4 Then Return
        Dim node = p(0), dlen = p(1)
        If p.Length < dlen + 4 Then Return
        Dim data(dlen - 1) As Byte
        Array.Copy(p, 2, data, 0, dlen)
        Dim cb = p(dlen + 3)
        Dim n As SimNode = Nothing
        Dim ok = node <> OwnId AndAlso Nodes.TryGetValue(node, n) AndAlso Not Failed.Contains(node)
        Res(&H13, 1)
        ' The transmit callback goes out at once, straight after the response, with no
        ' transmission time and no routing. A real controller sends it only when the transmission
        ' has ended. Broadcast (0xFF) always reports success here, even though no node receives
        ' it.
        If cb <> 0 Then Req(&H13, cb, CByte(If(ok OrElse node = &HFF, 0, 1)))
        If ok Then n.Receive(data)
    End Sub

    Private Sub RequestNodeInfo(p As Byte())
        Dim n As SimNode = Nothing
        If p.Length < 1 OrElse Not Nodes.TryGetValue(p(0), n) OrElse n.Id = OwnId Then
            Res(&H60, 0)
            Return
        End If
        Res(&H60, 1)
        If Failed.Contains(n.Id) Then Req(&H49, &H81, 0, 0) : Return ' NODE_INFO_REQ_FAILED
        Dim nif = n.NodeInfo
        Dim send = Sub()
                       Dim u As New List(Of Byte) From {&H84, CByte(n.Id), CByte(nif.Length)}
                       u.AddRange(nif)
                       Req(&H49, u.ToArray)
                   End Sub
        If NifDelayMs > 0 Then Schedule(NifDelayMs, send) Else send()
    End Sub

    Private Sub Routes(func As Byte, p As Byte())
        ' ASSIGN/DELETE (SUC) RETURN ROUTE: RES accepted, callback with the last byte as its id.
        Res(func, 1)
        ' The callback always reports status 0 at once, for any node, including one that does not
        ' exist or has failed. A real controller reports the outcome of transmitting the routes to
        ' the node.
        If p.Length > 0 AndAlso p(p.Length - 1) <> 0 Then Req(func, p(p.Length - 1), 0)
    End Sub

    ''' <summary>GET (92) / SET (93) LAST WORKING ROUTE of a node: node, result, four repeaters, speed.</summary>
    Private Sub LastRoute(func As Byte, p As Byte())
        Dim n As SimNode = Nothing
        Dim known = p.Length > 0 AndAlso Nodes.TryGetValue(p(0), n)
        Dim id = If(p.Length > 0, p(0), CByte(0))
        If func = &H93 Then
            If known AndAlso p.Length >= 6 Then n.LastRoute = p.Skip(1).Take(5).ToArray
            Res(func, id, CByte(If(known AndAlso p.Length >= 6, 1, 0)))
        ElseIf known Then
            Res(func, {id, CByte(1)}.Concat(n.LastRoute).ToArray)
        Else
            Res(func, id, 0, 0, 0, 0, 0, 0)
        End If
    End Sub

    Private Sub RemoveFailed(p As Byte())
        ' A node that answers is no failed node (callback NODE_OK, 0); a failed one is removed (FAILED_NODE_REMOVED, 1).
        If p.Length < 1 OrElse Not Nodes.ContainsKey(p(0)) Then
            Res(&H61, 8)
            Return
        End If
        Res(&H61, 0)
        Dim removed = Failed.Remove(p(0)) AndAlso Nodes.Remove(p(0))
        If removed Then Log("failed node removed: " & p(0)) : StateChanged()
        If p.Length > 1 AndAlso p(1) <> 0 Then Req(&H61, p(1), CByte(If(removed, 1, 0)))
    End Sub
#End Region

#Region "Controller functions"
    Friend Function TakeFail() As Boolean
        If Not FailNext Then Return False
        FailNext = False
        Log("answering FAILED (--fail-next)")
        Return True
    End Function

    ''' <summary>Sends a callback only while the same function run is still in progress.</summary>
    Friend Sub Later(ms As Integer, gen As Integer, a As Action)
        Schedule(ms, Sub()
                         If gen = BusyGen AndAlso Busy <> 0 Then a()
                     End Sub)
    End Sub

    Friend Function Start(func As Integer, cb As Byte) As Integer
        Busy = func : BusyCb = cb : AddedId = 0
        BusyGen += 1
        Return BusyGen
    End Function

    Private Sub AddNode(p As Byte())
        If p.Length < 1 Then Return
        Dim mode = p(0) And &HF
        Dim cb As Byte = If(p.Length > 1, p(1), CByte(0))
        If mode = 5 OrElse mode = 6 Then
            ' ADD_NODE_STOP: after PROTOCOL_DONE (or while waiting) the stop is answered with DONE.
            If Busy = &H4A Then
                Dim nid = AddedId
                Busy = 0
                If cb <> 0 Then Req(&H4A, cb, 6, CByte(nid), 0)
                Log("add stopped, node " & nid)
            End If
            Return
        End If
        Dim g = Start(&H4A, cb)
        Req(&H4A, cb, 1, 0, 0)                                  ' LEARN_READY
        If (Caps And 1) <> 0 AndAlso (Caps And 4) = 0 Then
            Req(&H4A, cb, &H23, 0, 0)                           ' NOT_PRIMARY
            Busy = 0
            Return
        End If
        Dim fail = TakeFail()
        ' No node ever has to be put into inclusion mode: one second after LEARN_READY, a node is
        ' always found, unless --fail-next is set or all ids from 2 to 232 are taken. A real
        ' controller stays ready until a node sends its node information frame or the host stops
        ' the add.
        Later(1000, g, Sub()
                           Req(&H4A, cb, 2, 0, 0)               ' NODE_FOUND
                           If fail Then
                               Later(300, g, Sub()
                                                 Req(&H4A, cb, 7, 0, 0)
                                                 Busy = 0
                                             End Sub)
                               Return
                           End If
                           Dim nid = 0
                           For k = 2 To 232
                               If Not Nodes.ContainsKey(k) Then nid = k : Exit For
                           Next
                           If nid = 0 Then
                               Later(300, g, Sub()
                                                 Req(&H4A, cb, 7, 0, 0)
                                                 Busy = 0
                                             End Sub)
                               Return
                           End If
                           Dim n = AddKind.Clone(nid)
                           Later(300, g, Sub()
                                             Dim nif = n.NodeInfo
                                             Req(&H4A, B(cb, If(n.IsController, 4, 3), nid, nif.Length).Concat(nif).ToArray) ' ADDING_SLAVE/CONTROLLER
                                             Later(300, g, Sub() Joined(&H4A, cb, n))
                                         End Sub)
                       End Sub)
    End Sub

    ''' <summary>A node taken into the network by an add (4A) or a controller change (4D): kept, then PROTOCOL_DONE.</summary>
    Friend Sub Joined(func As Byte, cb As Byte, n As SimNode)
        Nodes(n.Id) = n
        AddedId = n.Id
        Log("node added: " & n.ToString)
        StateChanged()
        Req(func, cb, 5, CByte(n.Id), 0)
    End Sub

    Private Sub RemoveNode(p As Byte())
        If p.Length < 1 Then Return
        Dim mode = p(0) And &HF
        Dim cb As Byte = If(p.Length > 1, p(1), CByte(0))
        If mode = 5 Then
            If Busy = &H4B Then
                Busy = 0
                If cb <> 0 Then Req(&H4B, cb, 6, 0, 0)
                Log("remove stopped")
            End If
            Return
        End If
        Dim g = Start(&H4B, cb)
        Req(&H4B, cb, 1, 0, 0)                                  ' LEARN_READY
        If (Caps And 1) <> 0 AndAlso (Caps And 4) = 0 Then
            Req(&H4B, cb, &H23, 0, 0)
            Busy = 0
            Return
        End If
        Dim fail = TakeFail()
        ' The node whose button is pressed: --remove-node, else the highest-numbered other node.
        Dim rid = 0
        If RemoveId <> 0 Then
            If Nodes.ContainsKey(RemoveId) AndAlso RemoveId <> OwnId Then rid = RemoveId
        Else
            For Each k In Nodes.Keys
                If k <> OwnId Then rid = k
            Next
        End If
        If rid = 0 AndAlso Not fail Then Return                 ' nobody to remove: stays ready until stopped
        ' As with adding, the node to remove is treated as found after a fixed second. A real
        ' controller waits for the node itself to announce its exclusion, and can exclude any node
        ' that does so, not one picked in advance.
        Later(1000, g, Sub()
                           Req(&H4B, cb, 2, 0, 0)               ' NODE_FOUND
                           If fail Then
                               Later(300, g, Sub()
                                                 Req(&H4B, cb, 7, 0, 0)
                                                 Busy = 0
                                             End Sub)
                               Return
                           End If
                           Dim n = Nodes(rid)
                           Later(300, g, Sub()
                                             Req(&H4B, cb, If(n.IsController, 4, 3), CByte(rid), 0)
                                             Later(300, g, Sub()
                                                               Nodes.Remove(rid)
                                                               If SucId = rid Then SucId = 0
                                                               Busy = 0
                                                               Log("node removed: " & rid)
                                                               StateChanged()
                                                               Req(&H4B, cb, 6, CByte(rid), 0) ' DONE
                                                           End Sub)
                                         End Sub)
                       End Sub)
    End Sub

    Private Sub SetDefault(p As Byte())
        Busy = 0 : BusyGen += 1
        Dim cb As Byte = If(p.Length > 0, p(0), CByte(0))
        NewOwnNetwork()
        Log(String.Format("reset to default: new home id {0:X8}", HomeId))
        StateChanged()
        Schedule(300, Sub() If cb <> 0 Then Req(&H42, cb))
    End Sub

    Friend Sub NewOwnNetwork()
        HomeId = CUInt(Rnd.Next(&H100000, Integer.MaxValue)) Or &HC0000000UI
        OwnId = 1 : Caps = &H18 : SucId = 1
        Nodes.Clear()
        Nodes.Add(1, SelfNode(1))
    End Sub

    Private Sub LearnMode(p As Byte())
        If p.Length < 1 Then Return
        Dim cb As Byte = If(p.Length > 1, p(1), CByte(0))
        If p(0) = 0 Then
            If Busy = &H50 Then Busy = 0 : Log("learn mode stopped")
            Return
        End If
        Dim g = Start(&H50, cb)
        Res(&H50, 1)
        Req(&H50, cb, 1, 0, 0)                                  ' LEARN_MODE_STARTED
        Dim fail = TakeFail()
        Later(1500, g, Sub()
                           Busy = 0
                           If fail Then
                               Req(&H50, cb, 7, 0, 0)
                               Return
                           End If
                           If (Caps And 2) <> 0 Then
                               ' Already on another network: the primary excludes it, it starts afresh.
                               NewOwnNetwork()
                               Log(String.Format("left the network: own network {0:X8}, node 1", HomeId))
                           Else
                               Nodes.Clear()
                               For Each n In JoinNodes
                                   Nodes(n.Id) = n
                               Next
                               Dim nid = 0
                               For k = 1 To 232
                                   If Not Nodes.ContainsKey(k) Then nid = k : Exit For
                               Next
                               Nodes(nid) = SelfNode(nid)
                               HomeId = JoinHome : OwnId = nid
                               SucId = 0
                               For Each n In JoinNodes
                                   If n.IsController Then SucId = n.Id : Exit For
                               Next
                               Caps = CByte(If(SucId <> 0, 7, 3))  ' secondary on another network (+ SIS present)
                               Log(String.Format("joined network {0:X8} as node {1}, caps {2:X2}, SUC {3}", HomeId, OwnId, Caps, SucId))
                           End If
                           StateChanged()
                           Req(&H50, cb, 6, CByte(OwnId), 0)       ' LEARN_MODE_DONE
                       End Sub)
    End Sub
#End Region

#Region "Log, state and image files"
    Friend Sub Log(s As String)
        Console.WriteLine(DateTime.Now.ToString("HH:mm:ss.fff") & " " & s)
    End Sub

    Friend Function Hex(b As Byte()) As String
        Return BitConverter.ToString(b).Replace("-", " ")
    End Function

    ''' <summary>Writes the network as the controller holds it to the --state file.</summary>
    Friend Sub StateChanged()
        If String.IsNullOrEmpty(StateFile) Then Return
        Dim sb As New StringBuilder
        sb.AppendLine(String.Format("home={0:X8}", HomeId))
        sb.AppendLine("controller=" & OwnId)
        sb.AppendLine(String.Format("caps={0:X2}", Caps))
        sb.AppendLine("suc=" & SucId)
        For Each n In Nodes.Values
            sb.AppendLine("node " & n.ToString)
        Next
        Dim tmp = StateFile & ".tmp"
        File.WriteAllText(tmp, sb.ToString)
        If File.Exists(StateFile) Then File.Delete(StateFile)
        File.Move(tmp, StateFile)
    End Sub

    Friend Sub SaveImage(node As Integer, img As Byte())
        If String.IsNullOrEmpty(ImageDir) Then Return
        Directory.CreateDirectory(ImageDir)
        Dim f = Path.Combine(ImageDir, "node" & node & ".bin")
        File.WriteAllBytes(f, img)
        Log("image written to " & f)
    End Sub
#End Region
End Module

' Stands in for a Z-NET Z-Wave controller (Serial API over TCP): CONTROLLER_CHANGE (4D), which hands the primary role
' to another controller, and MEMORY_PUT_BUFFER (24) into the controller's memory, whose home id, node table and last
' node id take effect at the next soft reset (08).

Imports System.Collections.Generic

Friend Module ChangeAndMemory
    ' Where this controller (ZW050x, manufacturer 0) keeps its network in memory, as the host writes it: the home id
    ' (4 bytes), a 5-byte record per node from node 1 (capability, security, reserved, generic, specific), the
    ' highest node id (1 byte).
    Private Const HomeIdAt As Integer = 40904, NodeTableAt As Integer = 41144, LastNodeAt As Integer = 50764
    ''' <summary>Memory written since the last soft reset, by address.</summary>
    Private ReadOnly Mem As New Dictionary(Of Integer, Byte)
    ''' <summary>Nodes an erase left behind: still on their network, they answer again once the controller knows them.</summary>
    Private ReadOnly LeftBehind As New Dictionary(Of Integer, SimNode)

    ''' <summary>
    ''' CONTROLLER_CHANGE (4D): mode, callback id. START (02): LEARN_READY (01), NODE_FOUND (02), ADDING_CONTROLLER (04)
    ''' with the new controller's node and NIF, PROTOCOL_DONE (05). STOP (05) then gives DONE (06): the new controller
    ''' is primary, this one secondary. A secondary answers NOT_PRIMARY (23).
    ''' </summary>
    Friend Sub ControllerChange(p As Byte())
        If p.Length < 1 Then Return
        Dim cb As Byte = If(p.Length > 1, p(1), CByte(0))
        If p(0) <> 2 Then
            If Busy <> &H4D Then Return
            Busy = 0
            If AddedId <> 0 Then
                Caps = CByte((Caps And Not 8) Or 1)             ' no longer IS_REAL_PRIMARY, now IS_SECONDARY
                Log(String.Format("controller change done: node {0} is primary, this controller secondary (caps {1:X2})", AddedId, Caps))
                StateChanged()
            End If
            If cb <> 0 Then Req(&H4D, cb, 6, CByte(AddedId), 0)
            Return
        End If
        Dim g = Start(&H4D, cb)
        Req(&H4D, cb, 1, 0, 0)                                  ' LEARN_READY
        If (Caps And 1) <> 0 Then
            Req(&H4D, cb, &H23, 0, 0)                           ' NOT_PRIMARY
            Busy = 0
            Return
        End If
        Dim nid = Enumerable.Range(2, 231).First(Function(k) Not Nodes.ContainsKey(k))
        Dim n = SelfNode(nid), nif = n.NodeInfo
        Later(1000, g, Sub() Req(&H4D, cb, 2, 0, 0))                                                       ' NODE_FOUND
        Later(1300, g, Sub() Req(&H4D, {cb, CByte(4), CByte(nid), CByte(nif.Length)}.Concat(nif).ToArray)) ' ADDING_CONTROLLER
        Later(1600, g, Sub() Joined(&H4D, cb, n))
    End Sub

    ''' <summary>MEMORY_PUT_BUFFER (24): offset (2 bytes), length (2 bytes), data; kept until the next soft reset.</summary>
    Friend Sub PutBuffer(p As Byte())
        If p.Length < 4 Then Return
        Dim off = p(0) * 256 + p(1), len = Math.Min(p(2) * 256 + p(3), p.Length - 4)
        For k = 0 To len - 1
            Mem(off + k) = p(4 + k)
        Next
        Log(String.Format("memory: {0} bytes written at {1}", len, off))
        Res(&H24, 1)
    End Sub

    ''' <summary>Before an erase (42): the other nodes stay on their network, out of reach until it is restored.</summary>
    Friend Sub LeaveBehind()
        For Each n In Nodes.Values.Where(Function(x) x.Id <> OwnId)
            LeftBehind(n.Id) = n
        Next
    End Sub

    ''' <summary>
    ''' SERIAL_API_SOFT_RESET (08): the home id and the node table (up to the last node id) written to the memory take
    ''' effect. A node of the table that an erase left behind is that node again; any other is a bare one of its kind.
    ''' </summary>
    Friend Sub SoftReset()
        Log("soft reset")
        If Mem.Count = 0 Then Return
        Dim at = Function(a As Integer) If(Mem.ContainsKey(a), CInt(Mem(a)), 0)
        If Mem.ContainsKey(HomeIdAt) Then HomeId = CUInt(at(HomeIdAt)) << 24 Or CUInt(at(HomeIdAt + 1) << 16 Or at(HomeIdAt + 2) << 8 Or at(HomeIdAt + 3))
        For id = 1 To If(Mem.ContainsKey(LastNodeAt), at(LastNodeAt), 232)
            Dim r = NodeTableAt + (id - 1) * 5
            If id = OwnId OrElse at(r) = 0 Then Continue For
            Dim n As SimNode = Nothing
            If Not LeftBehind.TryGetValue(id, n) Then n = SimNode.Parse(id & ",0000,0000,0000,1.0,0000,0" & If(at(r + 3) <= 2, ",controller", ""))
            Nodes(id) = n
        Next
        Mem.Clear()
        Log(String.Format("memory applied: home id {0:X8}, nodes {1}", HomeId, String.Join(",", Nodes.Keys)))
        StateChanged()
    End Sub
End Module

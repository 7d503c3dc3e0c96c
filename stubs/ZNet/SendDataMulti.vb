' Stands in for a Z-NET Z-Wave controller (Serial API over TCP): SEND DATA MULTI (14), one command to several nodes.

Friend Module SendDataMulti
    ''' <summary>
    ''' SEND DATA MULTI (14): node count, nodes, length, command, tx options, callback id. RES true, the callback
    ''' TRANSMIT_COMPLETE_OK (the nodes do not acknowledge a multicast), then each node of the network gets the command.
    ''' </summary>
    Friend Sub Multicast(p As Byte())
        If p.Length < 2 OrElse p.Length < p(0) + 4 OrElse p.Length < p(0) + p(p(0) + 1) + 4 Then Return
        Dim count = p(0), dlen = p(p(0) + 1)
        Dim data = p.Skip(count + 2).Take(dlen).ToArray
        Dim cb = p(count + dlen + 3)
        Res(&H14, 1)
        If cb <> 0 Then Req(&H14, cb, 0)
        For Each id In p.Skip(1).Take(count)
            Dim n As SimNode = Nothing
            If id <> OwnId AndAlso Nodes.TryGetValue(id, n) Then n.Receive(data)
        Next
    End Sub
End Module

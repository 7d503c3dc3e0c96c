' Stands in for a Z-NET Z-Wave controller (Serial API over TCP): nodes made to fail (they no longer answer) and the
' controller's replacing of a failed node.

Imports System.Collections.Generic
Imports System.Threading

Friend Module FailedNodes
    ''' <summary>The nodes made to fail, until they are removed or replaced (changed only on the worker thread).</summary>
    Friend ReadOnly Failed As New HashSet(Of Integer)

    ''' <summary>
    ''' Reads the lines "fail N" of the stand-in's input, when it is redirected (a pipe or file; a stand-in started in the
    ''' background of a terminal would be stopped by reading it): node N fails from then on. "garble N": node N's next
    ''' encapsulated frame arrives with a byte changed on its way.
    ''' </summary>
    Friend Sub ReadCommands()
        If Not Console.IsInputRedirected Then Return
        Dim t As New Thread(Sub()
                                Do
                                    Dim l = Console.ReadLine()
                                    If l Is Nothing Then Exit Do
                                    Dim w = l.Trim.Split(" "c)
                                    Dim id As Integer
                                    If w.Length = 2 AndAlso w(0) = "fail" AndAlso Integer.TryParse(w(1), id) Then
                                        Schedule(0, Sub()
                                                        Failed.Add(id)
                                                        Log("node " & id & " failed: it no longer answers")
                                                    End Sub)
                                    ElseIf w.Length = 2 AndAlso w(0) = "garble" AndAlso Integer.TryParse(w(1), id) Then
                                        Schedule(0, Sub() Nodes(id).Garble = True)
                                    Else
                                        Log("unknown command: " & l)
                                    End If
                                Loop
                            End Sub) With {.IsBackground = True}
        t.Start()
    End Sub

    ''' <summary>
    ''' REPLACE FAILED NODE (63): node, callback id; RES 0 (started), 8 for no node of the network. A node that answers is no
    ''' failed node: callback NODE_OK (0). A failed one: callback REPLACE (3), ready for the new node, then the --add-node
    ''' kind included under the failed node's id: REPLACE_DONE (4).
    ''' </summary>
    Friend Sub ReplaceFailed(p As Byte())
        If p.Length < 2 OrElse Not Nodes.ContainsKey(p(0)) Then
            Res(&H63, 8)
            Return
        End If
        Dim id = p(0), cb = p(1)
        Res(&H63, 0)
        If Not Failed.Contains(id) Then
            Req(&H63, cb, 0)
            Return
        End If
        Req(&H63, cb, 3)
        Schedule(1000, Sub()
                           Failed.Remove(id)
                           Nodes(id) = AddKind.Clone(id)
                           Log("failed node replaced: " & Nodes(id).ToString)
                           StateChanged()
                           Req(&H63, cb, 4)
                       End Sub)
    End Sub
End Module

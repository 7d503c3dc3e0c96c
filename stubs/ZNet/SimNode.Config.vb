' Stands in for a Z-NET Z-Wave controller (Serial API over TCP): what a simulated node answers to the
' Configuration (0x70) and Association (0x85) command classes.

Imports System.Collections.Generic

Partial Friend Class SimNode
    ''' <summary>Association groups of every node, and the nodes one group holds at most.</summary>
    Private Const AssocGroups As Integer = 3, AssocMax As Integer = 5

    ''' <summary>Per node (key node * 256 + number): a parameter's size byte and value as set, a group's nodes.</summary>
    Private Shared ReadOnly Params As New Dictionary(Of Integer, Byte()), Groups As New Dictionary(Of Integer, List(Of Byte))

    ''' <summary>CONFIGURATION_SET keeps the value, CONFIGURATION_GET answers its REPORT (a parameter never set: 1 byte, 0).</summary>
    Private Sub Configuration(cmd As Byte())
        If cmd.Length < 3 Then Return
        Dim k = Id * 256 + cmd(2), v As Byte() = Nothing
        Select Case cmd(1)
            Case 4 : If cmd.Length > 4 Then Params(k) = cmd.Skip(3).ToArray
            Case 5
                If Not Params.TryGetValue(k, v) Then v = {1, 0}
                Program.SendFromNode(Id, New Byte() {&H70, 6, cmd(2)}.Concat(v).ToArray)
        End Select
    End Sub

    ''' <summary>ASSOCIATION SET (1) adds nodes to a group, GET (2) reports them, REMOVE (4) takes them out (none named: all), GROUPINGS_GET (5).</summary>
    Private Sub Association(cmd As Byte())
        If cmd(1) = 5 Then Reply(&H85, 6, AssocGroups)
        If cmd.Length < 3 Then Return
        Dim l As List(Of Byte) = Nothing
        If Not Groups.TryGetValue(Id * 256 + cmd(2), l) Then l = New List(Of Byte) : Groups(Id * 256 + cmd(2)) = l
        Select Case cmd(1)
            Case 1 : l.AddRange(cmd.Skip(3).Where(Function(n) Not l.Contains(n)).Distinct.Take(AssocMax - l.Count).ToArray)
            Case 2 : Program.SendFromNode(Id, New Byte() {&H85, 3, cmd(2), AssocMax, 0}.Concat(l).ToArray)
            Case 4 : l.RemoveAll(Function(n) cmd.Length = 3 OrElse cmd.Skip(3).Contains(n))
        End Select
    End Sub
End Class

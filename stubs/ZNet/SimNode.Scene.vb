' Stands in for a Z-NET Z-Wave controller (Serial API over TCP): a node that is a binary switch or a dimmer (its
' spec's word "switch" or "dimmer"): Basic, Switch Binary / Switch Multilevel, Scene Activation and Scene Actuator
' Configuration, as the host sends them.

Imports System.Collections.Generic

Partial Friend Class SimNode
    ''' <summary>The switch's level as it reports it: 0 off, 255 on (a binary switch), 1-99 (a dimmer).</summary>
    Public Level As Integer
    ''' <summary>A dimmer's last level other than off, which 255 (on) restores.</summary>
    Private lastOn As Integer = 99
    ''' <summary>Scene id -> {level, dimming duration}, from Scene Actuator Configuration Set.</summary>
    Private scenes As Dictionary(Of Integer, Integer())

    ''' <summary>The switch class of a "dimmer" (26) or "switch" (25) node, else 0.</summary>
    Private Function SwitchClass() As Integer
        Return If(Options.Contains("dimmer"), &H26, If(Options.Contains("switch"), &H25, 0))
    End Function

    ''' <summary>What a switch or dimmer lists besides the others: Basic, its switch class, Scene Activation (2B) and Scene Actuator Configuration (2C).</summary>
    Public Function SceneClasses() As Byte()
        If SwitchClass() = 0 Then Return New Byte() {}
        Return New Byte() {&H20, CByte(SwitchClass()), &H2B, &H2C}
    End Function

    ''' <summary>Basic, switch and scene commands to a switch or dimmer; False for any other command or node.</summary>
    Private Function SceneCommand(cmd As Byte()) As Boolean
        Dim cc = cmd(0), c = cmd(1)
        If SwitchClass() = 0 OrElse Not SceneClasses.Contains(cc) Then Return False
        If scenes Is Nothing Then scenes = New Dictionary(Of Integer, Integer())
        If cc = &H2C AndAlso c = 1 AndAlso cmd.Length > 5 Then
            ' SET: scene id, dimming duration, override (bit 7: the level given, else the current one), level
            scenes(cmd(2)) = {If((cmd(4) And &H80) <> 0, cmd(5), Level), cmd(3)}
            Program.Log(String.Format("node {0}: scene {1} configured: level {2}, duration {3}", Id, cmd(2), scenes(cmd(2))(0), cmd(3)))
        ElseIf cc = &H2C AndAlso c = 2 AndAlso cmd.Length > 2 Then
            ' GET -> REPORT scene id, level, dimming duration (a scene never configured: on, at once)
            Dim s As Integer() = Nothing
            If Not scenes.TryGetValue(cmd(2), s) Then s = {255, 0}
            Reply(&H2C, 3, cmd(2), s(0), s(1))
        ElseIf cc = &H2B AndAlso c = 1 AndAlso cmd.Length > 2 Then
            ' SET: scene id, dimming duration; the node goes to the scene's level
            Dim s As Integer() = Nothing
            If Not scenes.TryGetValue(cmd(2), s) Then s = {255, 0}
            SetLevel(s(0), "scene " & cmd(2))
        ElseIf c = 1 AndAlso cmd.Length > 2 Then
            SetLevel(cmd(2), "set") ' Basic / switch SET
        ElseIf c = 2 Then
            Reply(cc, 3, Level) ' Basic / switch GET -> REPORT
        End If
        Return True
    End Function

    ''' <summary>0 off; a binary switch is on (255) at any other value; a dimmer goes to 1-99 (above: 99), 255 to its last level.</summary>
    Private Sub SetLevel(v As Integer, why As String)
        If SwitchClass() = &H25 Then
            Level = If(v = 0, 0, 255)
        Else
            Level = If(v = 255, lastOn, Math.Min(v, 99))
            If Level > 0 Then lastOn = Level
        End If
        Program.Log(String.Format("node {0}: level {1} ({2})", Id, Level, why))
    End Sub
End Class

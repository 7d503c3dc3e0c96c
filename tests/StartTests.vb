Imports System.Reflection

''' <summary>
''' The program's start: FrmMain loads as FrmMain_Load does it, without the licence timer ticking.
''' </summary>
Public Class StartTests

    Private Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic

    ''' <summary>Reads a field or property of the form (or a type's shared member) by name.</summary>
    Friend Shared Function Member(ByVal target As Object, ByVal name As String, Optional ByVal t As Type = Nothing) As Object
        If t Is Nothing Then t = target.GetType
        Dim p As PropertyInfo = t.GetProperty(name, Flags)
        If p IsNot Nothing Then Return p.GetValue(target, Nothing)
        Return t.GetField(name, Flags).GetValue(target)
    End Function

    ''' <summary>
    ''' Creates FrmMain and runs its Load handler directly. No message loop runs, so neither
    ''' timer can tick; both are stopped right after Load.
    ''' </summary>
    Friend Shared Function LoadMainForm() As Form
        Dim frm As New ZUpdate.FrmMain
        GetType(ZUpdate.FrmMain).GetMethod("FrmMain_Load", Flags).Invoke(frm, New Object() {frm, EventArgs.Empty})
        CType(Member(frm, "TmrStart"), Timer).Enabled = False
        CType(Member(frm, "TmrWarn"), Timer).Enabled = False
        Return frm
    End Function

    ''' <summary>A control of the form by its field name.</summary>
    Friend Shared Function Ctl(Of T)(frm As Form, name As String) As T
        Return CType(Member(frm, name), T)
    End Function

    ''' <summary>Pumps the form's messages until cond holds or the seconds run out.</summary>
    Friend Shared Function WaitFor(cond As Func(Of Boolean), seconds As Integer) As Boolean
        Dim t As DateTime = DateTime.Now
        Do Until cond()
            If DateTime.Now.Subtract(t).TotalSeconds > seconds Then Return False
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        Return True
    End Function

    ''' <summary>
    ''' Ends what LoadMainForm and the test started, as a host ends the plug-in (EndPlugin), then disposes
    ''' the form: closing it would run FrmMain_FormClosed's End, which ends the test run.
    ''' </summary>
    Friend Shared Sub EndMainForm(frm As Form)
        If frm Is Nothing Then Return
        Try
            EndPlugin(CType(Member(frm, "plug"), HomeSeerAPI.IPlugInAPI))
        Finally
            frm.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Ends the plug-in as a host does: HSPI.ShutdownIO, called from another thread as a host calls it,
    ''' sets the shutdown flag at which the library's threads end. Messages are pumped meanwhile (those
    ''' threads log into the form, if any) until ShutdownIO and the threads of each interface and of each
    ''' network's Z-Wave object have ended (the next test's InitIO clears the flag).
    ''' </summary>
    Friend Shared Sub EndPlugin(plug As HomeSeerAPI.IPlugInAPI)
        Dim owners As New List(Of Object)
        For Each iset As Object In CType(Member(Nothing, "gInterfaceSettings", GetType(ZUpdate.HSPI)), SortedList).Values
            owners.Add(Member(iset, "API"))
        Next
        Dim dm As Object = Member(Nothing, "DM", GetType(ZUpdate.HSPI).Assembly.GetType("ZUpdate.Globals"))
        If dm IsNot Nothing Then owners.AddRange(From st In CType(Member(dm, "gIFStuff"), IDictionary).Values Select Member(st, "mvargZWave"))
        Dim threads As List(Of Threading.Thread) = (From o In owners Where o IsNot Nothing From f In o.GetType.GetFields(Flags)
                                                    Where f.FieldType Is GetType(Threading.Thread) AndAlso f.GetValue(o) IsNot Nothing
                                                    Select CType(f.GetValue(o), Threading.Thread)).ToList
        Dim shutdown As New Threading.Thread(AddressOf plug.ShutdownIO) With {.Name = "ShutdownIO"}
        shutdown.Start()
        threads.Add(shutdown)
        Dim alive As Func(Of String) = Function() String.Join(", ", threads.Where(Function(t) t.IsAlive).Select(Function(t) t.Name))
        Assert.True(WaitFor(Function() alive() = "", 30), "still running after ShutdownIO: " & alive())
        ' each interface's response sweep, a timer that starts itself again at the end of each tick, is stopped
        ' again once a tick under way has ended
        Dim sweeps As List(Of Timers.Timer) = (From o In owners Where o IsNot Nothing AndAlso o.GetType.GetField("Response", Flags) IsNot Nothing
                                               Let r = Member(o, "Response") Where r IsNot Nothing
                                               Select CType(Member(r, "colTimer"), Timers.Timer)).ToList
        sweeps.ForEach(Sub(t) t.Stop())
        Threading.Thread.Sleep(100)
        sweeps.ForEach(Sub(t) t.Stop())
    End Sub

    <Fact>
    Public Sub FrmMain_Load_StartsPluginAndFillsInterfaceChoices()
        Dim frm As Form = LoadMainForm()
        Try
            Dim asm As Assembly = frm.GetType.Assembly

            ' New HSPI and New hsapi as Load does them
            Assert.Equal("HSPI", Member(frm, "plug").GetType.Name)
            Assert.Equal("hsapi", Member(Nothing, "hs", asm.GetType("ZUpdate.Globals")).GetType.Name)

            ' InitIO("") returned "": Load logs any other answer
            Dim log As String = CType(Member(frm, "TxtLog"), TextBox).Text
            Assert.DoesNotContain("Error initializing", log)

            ' the two interface choices
            Dim cmb As ComboBox = CType(Member(frm, "CmbInterfaces"), ComboBox)
            Assert.Equal(2, cmb.Items.Count)
            Assert.Equal("USB Z-Wave Interface", cmb.Items(0).ToString)
            Assert.Equal("HomeSeer Z-NET Ethernet", cmb.Items(1).ToString)

            ' the licence timer never ran: no licence dialog was opened
            Assert.False(CType(Member(frm, "TmrStart"), Timer).Enabled)
            For Each f As Form In Application.OpenForms
                Assert.NotEqual("FrmLicense", f.GetType.Name)
            Next
        Finally
            EndMainForm(frm)
        End Try
    End Sub

End Class

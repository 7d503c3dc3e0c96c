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
        Dim asm As Assembly = GetType(ZUpdate.FrmMain).Assembly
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

    <Fact>
    Public Sub FrmMain_Load_StartsPluginAndFillsInterfaceChoices()
        Dim frm As Form = LoadMainForm()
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
    End Sub

End Class

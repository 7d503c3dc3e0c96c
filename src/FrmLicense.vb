''' <summary>
''' Dialog that registers the application: the register button clears clsRegister's error string,
''' submits the two text boxes through DoRegisterInternet, then queries the registration status to
''' decide the outcome. The mode field is set to 0 when the online option is checked, and that value
''' controls whether the entered ID and password are saved after a successful registration. Loading
''' checks the online option, which fires its CheckedChanged handler to set the labels and mode.
''' </summary>
Public Class FrmLicense
    ' Mode: 0=registered online, 1=registered Manually
    Dim mode As Integer

   
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButReg.Click

        ' Cleared first so that a non-empty value afterwards can only come from this registration
        ' attempt.
        clsRegister.LastErrorString = ""

        clsRegister.DoRegisterInternet("ZFlash", Txt1.Text, Txt2.Text, "")

        If clsRegister.LastErrorString <> "" Then
            MsgBox(clsRegister.LastErrorString, MsgBoxStyle.Exclamation, Me.Text)
        Else

            ' A registered status closes the dialog with OK. A trial status also closes with OK
            ' after reporting the days left. Any other status keeps the dialog open.
            If clsRegister.GetRegistrationStatus("ZFlash", False, False, False) = hsutil.REGISTRATION_MODES.REG_REGISTERED Then
                If mode = 0 Then
                    clsRegister.SaveLicenseID("ZFlash", Txt1.Text, Txt2.Text)
                End If

                MsgBox("Registration Successful, thank you.")
                DialogResult = DialogResult.OK
                Close()

            Else

                If clsRegister.GetRegistrationStatus("ZFlash", False, False, False) = hsutil.REGISTRATION_MODES.REG_TRIAL Then
                    MsgBox("Registered as a trial with " & clsRegister.DaysLeftOnTrial("ZFlash").ToString & " days left.", MsgBoxStyle.OkOnly, Me.Text)
                    DialogResult = DialogResult.OK
                    Close()

                Else
                    MsgBox("Registration failed: " & clsRegister.LastErrorString)
                End If

            End If

        End If

    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub FrmLicense_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ROnline.Checked = True
        RManual.Checked = False

    End Sub

    Private Sub ROnline_CheckedChanged(sender As Object, e As EventArgs) Handles ROnline.CheckedChanged
        Lbl1.Text = "Enter License ID:"
        Lbl2.Text = "Enter License Password:"
        LblRegType.Text = "Register the software through the Internet"
        Txt1.Visible = True
        mode = 0
    End Sub

    Private Sub ButHelp_Click(sender As Object, e As EventArgs) Handles ButHelp.Click
        Try
            ' Failures to open the help page are ignored, so the dialog stays usable.
            Process.Start("http://help.homeseer.com/help/Z-Flash/static/default.htm")
        Catch ex As Exception
        End Try
    End Sub
End Class

' Modal warning dialog whose OK and Cancel buttons set DialogResult and close it. The constructor
' turns the warning phrases in RichTextBox1 red by calling colorWord once per phrase, after
' InitializeComponent has filled in the text.
Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms

Public Class DlgWarning

  Public Sub New()
    MyBase.New()
    ' This call is required by the Windows Form Designer.
    Me.InitializeComponent()
    Dim keyWords As New List(Of String)()
    keyWords.Add("IMPORTANT")
    keyWords.Add("USE OF THIS SOFTWARE MAY RENDER YOUR Z-WAVE PRODUCTS INOPERABLE!")

    For i As Integer = 0 To keyWords.Count - 1
      colorWord(keyWords(i), Color.Red)
    Next

  End Sub
  Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
    Me.DialogResult = DialogResult.OK
    Me.Close()
  End Sub

  Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
    Me.DialogResult = DialogResult.Cancel
    Me.Close()
  End Sub


  Public Sub colorWord(ByVal word As String, ByVal color As Color)
    Dim intLoop As Integer, intSubLoop As Integer

    ' Checks every start position for a case-sensitive match of the whole word and colours each
    ' match by selecting it. Reading past the end of the text throws, and the Catch turns that
    ' into a no-match, which also covers the last index, equal to TextLength. A one-character word
    ' never matches, since validWord only becomes True inside the inner loop.
    For intLoop = 0 To Me.RichTextBox1.TextLength
      Try
        If Me.RichTextBox1.Text.ElementAt(intLoop).ToString() = word.ElementAt(0).ToString() Then
          ' Check all chars until first letter do not match
          Dim validWord As Boolean = False
          For intSubLoop = 1 To word.Count() - 1

            If Me.RichTextBox1.Text.ElementAt(intLoop + intSubLoop) = word.ElementAt(intSubLoop) Then
              validWord = True
            Else
              validWord = False
              Exit For
            End If
          Next


          If validWord Then
            Me.RichTextBox1.[Select](intLoop, word.Length)
            Me.RichTextBox1.SelectionColor = color
          End If
        End If
      Catch ex As Exception
      End Try
    Next
  End Sub

  Private Sub RichTextBox1_TextChanged(sender As Object, e As EventArgs) Handles RichTextBox1.TextChanged
  End Sub
End Class

''' <summary>
''' The licence dialog: the licence state and this machine's serial number. It makes and accepts no key.
''' </summary>
Public Class Form2
    Inherits System.Windows.Forms.Form

    Friend WithEvents Label1 As New Label With {.AutoSize = True, .Location = New Point(20, 20)}
    Friend WithEvents Button1 As New Button With {.Text = "Close", .Location = New Point(20, 80), .DialogResult = DialogResult.OK}

    Public Sub New()
        Me.Text = "Licence"
        Me.ClientSize = New System.Drawing.Size(320, 120)
        Me.Controls.AddRange(New Control() {Label1, Button1})
    End Sub

    Private Sub Form2_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged
        Label1.Text = If(trialmode, "Trial Mode", "Licensed") & vbCrLf & "Serial number: " & Form1.TextBox2.Text
    End Sub
End Class

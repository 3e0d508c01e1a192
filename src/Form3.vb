''' <summary>
''' About: the program's name and version.
''' </summary>
Public Class Form3
    Inherits System.Windows.Forms.Form

    Public Sub New()
        Me.Text = "About"
        Me.ClientSize = New System.Drawing.Size(320, 120)
        ' The label shows the assembly's title and full version string, so it follows the assembly
        ' attributes and not any setting.
        Me.Controls.Add(New Label With {.AutoSize = True, .Location = New Point(20, 20),
                        .Text = My.Application.Info.Title & " " & My.Application.Info.Version.ToString})
        ' A button with DialogResult OK closes the dialog when it is shown modally, so no Click
        ' handler is needed.
        Me.Controls.Add(New Button With {.Text = "Close", .Location = New Point(20, 80), .DialogResult = DialogResult.OK})
    End Sub
End Class

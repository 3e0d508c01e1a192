''' <summary>
''' Wait window: Finding files, please wait...
''' </summary>
Public Class Form5
    Inherits System.Windows.Forms.Form

    Public Sub New()
        Me.Text = "xls42"
        Me.ClientSize = New System.Drawing.Size(320, 60)
        Me.Controls.Add(New Label With {.Text = "Finding files, please wait...", .AutoSize = True, .Location = New Point(20, 22)})
    End Sub
End Class

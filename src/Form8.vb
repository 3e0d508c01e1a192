''' <summary>
''' Wait window: Stopping the search...
''' </summary>
Public Class Form8
    Inherits System.Windows.Forms.Form

    Public Sub New()
        Me.Text = "xls42"
        Me.ClientSize = New System.Drawing.Size(320, 60)
        Me.Controls.Add(New Label With {.Text = "Stopping the search...", .AutoSize = True, .Location = New Point(20, 22)})
    End Sub
End Class

''' <summary>
''' Wait window: Saving the list, please wait...
''' </summary>
Public Class Form4
    Inherits System.Windows.Forms.Form

    Public Sub New()
        Me.Text = "xls42"
        Me.ClientSize = New System.Drawing.Size(320, 60)
        Me.Controls.Add(New Label With {.Text = "Saving the list, please wait...", .AutoSize = True, .Location = New Point(20, 22)})
    End Sub
End Class

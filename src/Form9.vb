''' <summary>
''' Wait window: Loading the last results, please wait...
''' </summary>
Public Class Form9
    Inherits System.Windows.Forms.Form

    Public Sub New()
        Me.Text = "xls42"
        Me.ClientSize = New System.Drawing.Size(320, 60)
        Me.Controls.Add(New Label With {.Text = "Loading the last results, please wait...", .AutoSize = True, .Location = New Point(20, 22)})
    End Sub
End Class

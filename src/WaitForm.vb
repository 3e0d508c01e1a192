''' <summary>
''' A small wait window with one line of text: Form4, Form5, Form8 and Form9.
''' </summary>
Public Class WaitForm
    Inherits System.Windows.Forms.Form

    Public Sub New(ByVal message As String)
        Me.Text = "xls42"
        Me.ClientSize = New System.Drawing.Size(320, 60)
        Me.Controls.Add(New Label With {.Text = message, .AutoSize = True, .Location = New Point(20, 22)})
    End Sub
End Class

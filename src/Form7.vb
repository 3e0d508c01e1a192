''' <summary>
''' How to run the program from the command line, in the forms that StartupModule reads.
''' </summary>
Public Class Form7
    Inherits System.Windows.Forms.Form

    Public Sub New()
        Me.Text = "Command Line"
        Me.ClientSize = New System.Drawing.Size(480, 140)
        Me.Controls.Add(New Label With {.AutoSize = True, .Location = New Point(20, 20), .Text =
            "xls42.exe FOLDER SAVE" & vbCrLf & "xls42.exe FOLDER CRITERIA SAVE" & vbCrLf & vbCrLf &
            "Scans FOLDER and adds the results to the workbook SAVE as a new sheet." & vbCrLf &
            "CRITERIA names a criteria set saved from Advanced criteria."})
        Me.Controls.Add(New Button With {.Text = "Close", .Location = New Point(20, 100), .DialogResult = DialogResult.OK})
    End Sub
End Class

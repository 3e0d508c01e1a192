Imports System.IO

''' <summary>
''' Advanced criteria: a name, four include texts and an include number, four exclude texts and an
''' exclude number. OK keeps them in Module1 and saves them as NAME.cri in the program folder, the ten
''' fields joined by "|" in the order loadcriteria reads them; a saved set is chosen by its name.
''' Closing any other way leaves crisel empty.
''' </summary>
Public Class Form6
    Inherits System.Windows.Forms.Form

    Friend WithEvents ComboBox1 As New ComboBox With {.Location = New Point(130, 12), .Width = 200}
    Friend WithEvents Button1 As New Button With {.Text = "OK", .Location = New Point(130, 260)}
    Friend WithEvents Button2 As New Button With {.Text = "Cancel", .Location = New Point(230, 260), .DialogResult = DialogResult.Cancel}
    ''' <summary>incri1 to incri5, then excri1 to excri5.</summary>
    Friend Fields(9) As TextBox

    Public Sub New()
        Me.Text = "Advanced Criteria"
        Me.ClientSize = New System.Drawing.Size(350, 300)
        Me.CancelButton = Button2
        Me.Controls.AddRange(New Control() {New Label With {.Text = "Name", .Location = New Point(12, 15)}, ComboBox1, Button1, Button2})
        Dim captions = {"Include", "Include", "Include", "Include", "Include over", "Exclude", "Exclude", "Exclude", "Exclude", "Exclude over"}
        For i = 0 To 9
            Fields(i) = New TextBox With {.Location = New Point(130, 40 + 21 * i), .Width = 200}
            Me.Controls.AddRange(New Control() {New Label With {.Text = captions(i), .Location = New Point(12, 43 + 21 * i)}, Fields(i)})
        Next
    End Sub

    Private Sub Form6_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged
        If Visible Then
            ComboBox1.Items.Clear()
            For Each saved In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.cri")
                ComboBox1.Items.Add(Path.GetFileNameWithoutExtension(saved))
            Next
        End If
    End Sub

    Private Sub ComboBox1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBox1.SelectedIndexChanged
        Dim words() As String = Split(File.ReadAllText(AppDomain.CurrentDomain.BaseDirectory & ComboBox1.Text & ".cri"), "|")
        For i = 0 To 9
            Fields(i).Text = words(i)
        Next
    End Sub

    Private Sub Button1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button1.Click
        incri1 = Fields(0).Text
        incri2 = Fields(1).Text
        incri3 = Fields(2).Text
        incri4 = Fields(3).Text
        incri5 = Fields(4).Text
        excri1 = Fields(5).Text
        excri2 = Fields(6).Text
        excri3 = Fields(7).Text
        excri4 = Fields(8).Text
        excri5 = Fields(9).Text
        crisel = ComboBox1.Text
        If crisel <> "" Then
            File.WriteAllText(AppDomain.CurrentDomain.BaseDirectory & crisel & ".cri", Join((From field In Fields Select field.Text).ToArray(), "|"))
        End If
        Me.DialogResult = DialogResult.OK
    End Sub

    Private Sub Form6_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        If Me.DialogResult <> DialogResult.OK Then crisel = ""
    End Sub
End Class

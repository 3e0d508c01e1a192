''' <summary>
''' Tests Form1's dialog buttons by running each inside WithForm1 and checking what they leave
''' behind. The folder set in FolderBrowserDialog1 must end up in TextBox1. The licence dialog's
''' first label must name Trial Mode and TextBox2's text. The titles of the About and Command Line
''' dialogs are recorded. Panel1 must have a set size after a resize. OnDialog is assigned before
''' the licence button is clicked so that the label text can be captured.
''' </summary>
Public Class DialogTests
    <Fact>
    Public Sub ChoosingAFolderPutsItInTextBox1()
        WithForm1(Sub(form)
                      form.FolderBrowserDialog1.SelectedPath = "/tmp"
                      form.Button13.PerformClick()
                      Assert.Equal("/tmp", form.TextBox1.Text)
                  End Sub)
    End Sub

    <Fact>
    Public Sub LicenceDialogShowsStateAndSerialAndKeepsTrialMode()
        Dim shown As String = Nothing
        OnDialog = Sub(dialog) shown = Descendants(dialog).OfType(Of Label)().First().Text
        WithForm1(Sub(form)
                      form.Button12.PerformClick()
                      Assert.Contains("Trial Mode", shown)
                      Assert.Contains(form.TextBox2.Text, shown)
                      Assert.Equal("Trial Mode", form.Label2.Text)
                  End Sub)
    End Sub

    <Fact>
    Public Sub AboutAndCommandLineDialogsOpenAndClose()
        WithForm1(Sub(form)
                      form.Button14.PerformClick()
                      form.Button17.PerformClick()
                      Assert.Equal({"About", "Command Line"}, Messages)
                  End Sub)
    End Sub

    <Fact>
    Public Sub ResizingKeepsPanelAtItsShareOfTheForm()
        WithForm1(Sub(form)
                      form.Size = New Drawing.Size(1000, 700)
                      ' The expected size is a fixed share of the form: 950 is 95% of the 1000
                      ' width, and 420 is 60% of the 700 height.
                      Assert.Equal(950, form.Panel1.Width)
                      Assert.Equal(420, form.Panel1.Height)
                  End Sub)
    End Sub
End Class

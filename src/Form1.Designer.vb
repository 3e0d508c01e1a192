Imports Microsoft.Office.Interop
Imports System.IO.Path
Imports Microsoft.Office.Interop.Excel

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents Button4 As System.Windows.Forms.Button
    Friend WithEvents Button5 As System.Windows.Forms.Button
    Friend WithEvents Button6 As System.Windows.Forms.Button
    Friend WithEvents Button7 As System.Windows.Forms.Button
    Friend WithEvents Button10 As System.Windows.Forms.Button
    Friend WithEvents Button11 As System.Windows.Forms.Button
    Friend WithEvents Button12 As System.Windows.Forms.Button
    Friend WithEvents Button13 As System.Windows.Forms.Button
    Friend WithEvents Button14 As System.Windows.Forms.Button
    Friend WithEvents Button15 As System.Windows.Forms.Button
    Friend WithEvents Button17 As System.Windows.Forms.Button
    Friend WithEvents Button18 As System.Windows.Forms.Button
    Friend WithEvents Button19 As System.Windows.Forms.Button
    Friend WithEvents Button20 As System.Windows.Forms.Button
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents LinkLabel1 As System.Windows.Forms.LinkLabel
    Friend WithEvents DataGridView3 As System.Windows.Forms.DataGridView

    ''' <summary>
    ''' DataGridView1's columns: index 0 is column1 (the path), index 11 is column12 (the search result),
    ''' and indexes 4 and 6 are the check-box columns column5 (password) and column3 (macros).
    ''' </summary>
    Private Sub InitializeComponent()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.Button3 = New System.Windows.Forms.Button()
        Me.Button4 = New System.Windows.Forms.Button()
        Me.Button5 = New System.Windows.Forms.Button()
        Me.Button6 = New System.Windows.Forms.Button()
        Me.Button7 = New System.Windows.Forms.Button()
        Me.Button8 = New System.Windows.Forms.Button()
        Me.Button10 = New System.Windows.Forms.Button()
        Me.Button11 = New System.Windows.Forms.Button()
        Me.Button12 = New System.Windows.Forms.Button()
        Me.Button13 = New System.Windows.Forms.Button()
        Me.Button14 = New System.Windows.Forms.Button()
        Me.Button15 = New System.Windows.Forms.Button()
        Me.Button16 = New System.Windows.Forms.Button()
        Me.Button17 = New System.Windows.Forms.Button()
        Me.Button18 = New System.Windows.Forms.Button()
        Me.Button19 = New System.Windows.Forms.Button()
        Me.Button20 = New System.Windows.Forms.Button()
        Me.CheckBox1 = New System.Windows.Forms.CheckBox()
        Me.CheckBox2 = New System.Windows.Forms.CheckBox()
        Me.CheckBox3 = New System.Windows.Forms.CheckBox()
        Me.TextBox1 = New System.Windows.Forms.TextBox()
        Me.TextBox2 = New System.Windows.Forms.TextBox()
        Me.TextBox3 = New System.Windows.Forms.TextBox()
        Me.TextBox4 = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.LinkLabel1 = New System.Windows.Forms.LinkLabel()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.DataGridView1 = New System.Windows.Forms.DataGridView()
        Me.DataGridView2 = New System.Windows.Forms.DataGridView()
        Me.DataGridView3 = New System.Windows.Forms.DataGridView()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.FolderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog()
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip()
        Me.SuspendLayout()
        '
        'Buttons, each at its place and with its caption
        '
        Dim buttons = {Button8, Button16, Button10, Button20, Button19, Button11, Button15, Button18, Button13,
                       Button12, Button14, Button17, Button2, Button3, Button4, Button5, Button6, Button7}
        Dim captions = {"Search", "Stop", "Open in Excel", "Show in Excel", "Properties", "Export", "Save List", "Load List", "Browse...",
                        "Licence", "About", "Command Line", "Test A1", "Test Open", "Query xls", "Query xlsm", "Test xlsx", "Test A1 Late"}
        For i = 0 To buttons.Length - 1
            buttons(i).Text = captions(i)
            buttons(i).Size = New System.Drawing.Size(95, 25)
            buttons(i).Location = New System.Drawing.Point(12 + 100 * (i Mod 9), If(i < 9, 70, 100))
        Next
        Me.Button13.Location = New System.Drawing.Point(420, 10)
        '
        'Starting path, serial number, search text and files found
        '
        Me.TextBox1.Location = New System.Drawing.Point(12, 12)
        Me.TextBox1.Size = New System.Drawing.Size(400, 20)
        Me.TextBox2.Location = New System.Drawing.Point(620, 12)
        Me.TextBox2.ReadOnly = True
        Me.TextBox2.Size = New System.Drawing.Size(120, 20)
        Me.Label2.Location = New System.Drawing.Point(750, 15)
        Me.Label2.AutoSize = True
        Me.CheckBox1.Text = "Search for text"
        Me.CheckBox1.Location = New System.Drawing.Point(12, 40)
        Me.CheckBox1.AutoSize = True
        Me.TextBox3.Location = New System.Drawing.Point(130, 38)
        Me.TextBox3.Size = New System.Drawing.Size(180, 20)
        Me.TextBox3.Enabled = False
        Me.CheckBox2.Text = "Fast mode"
        Me.CheckBox2.Location = New System.Drawing.Point(320, 40)
        Me.CheckBox2.AutoSize = True
        Me.CheckBox3.Text = "Advanced criteria"
        Me.CheckBox3.Location = New System.Drawing.Point(420, 40)
        Me.CheckBox3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(550, 42)
        Me.Label3.AutoSize = True
        Me.Label4.Text = "Files found:"
        Me.Label4.Location = New System.Drawing.Point(620, 42)
        Me.Label4.AutoSize = True
        Me.TextBox4.Location = New System.Drawing.Point(700, 38)
        Me.TextBox4.Size = New System.Drawing.Size(60, 20)
        Me.LinkLabel1.Text = "Web site"
        Me.LinkLabel1.Location = New System.Drawing.Point(780, 42)
        Me.LinkLabel1.AutoSize = True
        Me.ProgressBar1.Location = New System.Drawing.Point(12, 132)
        Me.ProgressBar1.Size = New System.Drawing.Size(895, 12)
        '
        'DataGridView1: the list of workbooks, in Panel1
        '
        Dim headers = {"Path", "Created", "Last Author", "Sheets", "Password", "Last Saved", "Macros", "Size (bytes)",
                       "Formulas", "Connections", "Age (days)", "Search Result", "Name", "Open Error", "External Links", "Notes"}
        For i = 0 To 15
            Dim column As System.Windows.Forms.DataGridViewColumn
            If i = 4 Or i = 6 Then
                column = New System.Windows.Forms.DataGridViewCheckBoxColumn()
            Else
                column = New System.Windows.Forms.DataGridViewTextBoxColumn()
            End If
            column.Name = "column" & If(i = 2, 7, If(i = 6, 3, i + 1))
            column.HeaderText = headers(i)
            Me.DataGridView1.Columns.Add(column)
        Next
        Me.DataGridView1.AllowUserToAddRows = False
        Me.DataGridView1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel1.Controls.Add(Me.DataGridView1)
        Me.Panel1.Location = New System.Drawing.Point(12, 150)
        '
        'DataGridView2 shows the query buttons' rows; DataGridView3 is a hidden work grid
        '
        Me.DataGridView2.AllowUserToAddRows = False
        Me.DataGridView2.Location = New System.Drawing.Point(12, 600)
        Me.DataGridView2.Size = New System.Drawing.Size(895, 90)
        Me.DataGridView2.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left
        Me.DataGridView3.Visible = False
        '
        'Form1
        '
        Me.ClientSize = New System.Drawing.Size(984, 700)
        Me.Controls.AddRange(buttons)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.TextBox1, Me.TextBox2, Me.Label2, Me.CheckBox1, Me.TextBox3, Me.CheckBox2,
                             Me.CheckBox3, Me.Label3, Me.Label4, Me.TextBox4, Me.LinkLabel1, Me.ProgressBar1, Me.Panel1, Me.DataGridView2, Me.DataGridView3})
        Me.Text = "xls42"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

#End Region

    Private Sub Button10_Click(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        ' GetObject raises an error when no Excel instance is running. On Error Resume Next turns
        ' that into Err.Number, and any later failure in this handler is passed over silently.
        On Error Resume Next
        Dim x = GetObject(, "Excel.Application")
        ' Zero means a running Excel was found, so the file opens there instead of in a new
        ' instance.
        If Err.Number = 0 Then
            Dim rcount = (DataGridView1.CurrentRow.Index)
            Dim w = GetObject(, "Excel.Application")
            w.Visible = True
            ' Column 0 of the current row supplies the file path. ReadOnly leaves the file
            ' unlocked for writing.
            Dim wb = w.Workbooks.Open(DataGridView1.Item(0, rcount).Value, ReadOnly:=True)
            Dim ws As Object
            ws = w.activesheet
            w.appactivate.caption()
            w.showme()
        Else
            Dim rcount = DataGridView1.CurrentRow.Index
            Dim w2 = CreateObject("Excel.Application", "")
            w2.Visible = True
            Dim wb = w2.Workbooks.Open(DataGridView1.Item(0, rcount).Value, ReadOnly:=True)
            Dim ws As Object
            ws = w2.activesheet
            w2.appactivate.caption()
            w2.showme()
        End If
        ' Clears the expected GetObject error so it is not seen by later Err checks.
        Err.Clear()
        x = Nothing
    End Sub
    ''' <summary>
    ''' Same flow as Button10_Click, but brings Excel forward with Activate.
    ''' </summary>
    Private Sub Button20_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button20.Click
        On Error Resume Next
        Dim x = GetObject(, "Excel.Application")
        If Err.Number = 0 Then
            Dim rcount = (DataGridView1.CurrentRow.Index)
            Dim w = GetObject(, "Excel.Application")
            w.Visible = True
            Dim wb = w.Workbooks.Open(DataGridView1.Item(0, rcount).Value, ReadOnly:=True)
            Dim ws As Object
            ws = w.activesheet
            w.activate()
        Else
            Dim rcount = DataGridView1.CurrentRow.Index
            Dim w2 = CreateObject("Excel.Application", "")
            w2.Visible = True
            Dim wb = w2.Workbooks.Open(DataGridView1.Item(0, rcount).Value, ReadOnly:=True)
            Dim ws As Object
            ws = w2.activesheet
            w2.activate()
        End If
        Err.Clear()
        x = Nothing
    End Sub

End Class

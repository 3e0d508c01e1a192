' Exports the results grid into a time-named sheet of an Excel workbook through late-bound
' automation, reloads a saved result list and search criteria from files in the program folder,
' counts matches in a spreadsheet read through the ACE OLE DB provider, and keeps the search
' option checkboxes consistent. auto_results takes the workbook path from auto_save, adds any
' error text to errlst, and ends the Excel processes whose ids were not in the snapshot taken at
' its start. loadlastresults fills DataGridView1 from the saved list and takes a header name for
' column 11 from the list's final row. loadcriteria sets the incri and excri values from the
' pipe-separated text of a .cri file.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel

Imports System.Data.OleDb

Imports System.IO

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents TextBox3 As System.Windows.Forms.TextBox
    ''' <summary>
    ''' CheckBox1 enables TextBox3 for a search term, and CheckBox1 and CheckBox2 uncheck each other
    ''' when either is checked.
    ''' </summary>
    Friend WithEvents CheckBox1 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox2 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox3 As System.Windows.Forms.CheckBox

    Private Sub auto_results()
        Dim dateandtime As DateTime = DateTime.Now
        Dim isnew As Boolean = False
        ' Ids of the Excel processes running before the export starts, compared at the end to pick
        ' which processes to kill.
        Dim excelbefore As Integer() = Process.GetProcessesByName("EXCEL").Select(Function(p) p.Id).ToArray()
        Dim appXL As Object
        ' A failure in this export stops it: its error is kept for msg.log and the Excel started
        ' here is told to quit.
        Try
            Dim savethisas As String = auto_save
            ' Excel is late-bound through CreateObject, so every member used on these Object
            ' variables is resolved only at run time.
            appXL = CreateObject("Excel.Application") ' Start Excel and get Application object.

            appXL.Visible = False ' Make Excel not visible 
            Dim wrkbk As Object
            Dim objbk As Object
            Try
                wrkbk = appXL.Workbooks.open(Filename:=savethisas)
                ' Only a file that does not open falls through to a fresh workbook, which is then
                ' saved with SaveAs under the same path. A name already taken leaves the added
                ' sheet under the name Excel gave it.
                objbk = wrkbk.sheets.add ' Populates the last SHEET BEGIN ADDED.
                ' The format holds day, month, year, hour and minute separated by dots, with no
                ' colon, which Excel rejects in sheet names.
                objbk.name = dateandtime.ToString("dd.MM.yyyy HH.mm")
                isnew = False
            Catch ex As Exception
                ' wrkbk is still Nothing only when Open itself failed, and in a new workbook the
                ' active sheet is its first one.
                If wrkbk Is Nothing Then
                    wrkbk = appXL.Workbooks.Add ' Add a new workbook
                    objbk = appXL.activesheet ' Populates the last SHEET BEGIN ADDED.
                    objbk.name = dateandtime.ToString("dd.MM.yyyy HH.mm")
                    isnew = True
                End If
            End Try

            ' Row 1 takes the titles of the first sixteen grid columns; a grid with fewer columns
            ' throws here and ends the export through the outer catch.
            objbk.Cells(1, 1).value = Me.DataGridView1.Columns(0).HeaderText
            objbk.Cells(1, 2).value = Me.DataGridView1.Columns(1).HeaderText
            objbk.Cells(1, 3).value = Me.DataGridView1.Columns(2).HeaderText
            objbk.Cells(1, 4).value = Me.DataGridView1.Columns(3).HeaderText
            objbk.Cells(1, 5).value = Me.DataGridView1.Columns(4).HeaderText
            objbk.Cells(1, 6).value = Me.DataGridView1.Columns(5).HeaderText
            objbk.Cells(1, 7).value = Me.DataGridView1.Columns(6).HeaderText
            objbk.Cells(1, 8).value = Me.DataGridView1.Columns(7).HeaderText
            objbk.Cells(1, 9).value = Me.DataGridView1.Columns(8).HeaderText
            objbk.Cells(1, 10).value = Me.DataGridView1.Columns(9).HeaderText
            objbk.Cells(1, 11).value = Me.DataGridView1.Columns(10).HeaderText
            objbk.Cells(1, 12).value = Me.DataGridView1.Columns(11).HeaderText
            objbk.Cells(1, 13).value = Me.DataGridView1.Columns(12).HeaderText
            objbk.Cells(1, 14).value = Me.DataGridView1.Columns(13).HeaderText
            objbk.Cells(1, 15).value = Me.DataGridView1.Columns(14).HeaderText
            objbk.Cells(1, 16).value = Me.DataGridView1.Columns(15).HeaderText

            For i As Integer = 0 To (Me.DataGridView1.Rows.Count - 1)
                For j As Integer = 0 To (Me.DataGridView1.Columns.Count - 1)
                    ' Grid row i goes to sheet row i+2, below the header, and grid column j goes
                    ' to sheet column j+1, so the grid cell at column 0, row 0 lands in A2.
                    objbk.Cells(i + 2, j + 1).value = Me.DataGridView1.Item(j, i).Value
                Next
            Next

            For k As Integer = 1 To 20
                ' Twenty sheet columns are autofitted whatever the grid's column count.
                objbk.columns(k).autofit()
            Next

            ' The last data row is the grid row count plus one for the header, so with 3 grid rows
            ' the loop links rows 2 to 4.
            Dim count As Integer = Me.DataGridView1.Rows.Count + 1
            Dim x As Integer = 2
            Do While x <= count
                Dim val As String = objbk.cells(x, 1).value
                ' The value in each first-column cell is used as the address of a hyperlink placed
                ' on that same cell.
                objbk.Hyperlinks.Add(objbk.cells(x, 1), val)
                x += 1
            Loop

            Dim picturelocation As String = AppDomain.CurrentDomain.BaseDirectory
            ' The picture must be wm.jpg in the program folder; if loading it throws, the export
            ' stops before the workbook is saved.
            objbk.SetBackgroundPicture(Filename:=picturelocation & "\wm.jpg")
            appXL.Visible = True ' Show the workbook. If this is omitted the EXCEL.EXE will be running in memory but no window will be shown. 
            ' A new workbook has no file yet, so it needs SaveAs to the auto_save path, while an
            ' opened one is saved in place.
            If isnew = True Then
                wrkbk.SaveAs(Filename:=savethisas)
            Else
                wrkbk.Save()
            End If

            ' The workbook is closed and its COM references released before Excel is told to quit.
            wrkbk.close()
            ReleaseComObject(objbk)
            ReleaseComObject(wrkbk)
            wrkbk = Nothing
            appXL.Quit()
            ReleaseComObject(appXL)
            appXL = Nothing
            ' This ends the EXCEL processes started here, not the user's own.
            For Each excelprocess As Process In System.Diagnostics.Process.GetProcessesByName("EXCEL")
                If Not excelbefore.Contains(excelprocess.Id) Then excelprocess.Kill()
            Next

        Catch ex As Exception
            errlst.Add(ex.ToString)
            If appXL IsNot Nothing Then appXL.Quit()
        End Try

    End Sub

    Private Sub Button14_Click(sender As Object, e As EventArgs) Handles Button14.Click
        Form3.ShowDialog()
    End Sub

    Private Sub LinkLabel1_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        System.Diagnostics.Process.Start("http://www.selvavel.com.au")
    End Sub

    ''' <summary>
    ''' Counts the cells of Sheet1 in a fixed workbook whose text contains TextBox3's text and shows
    ''' that number in a message box; any error is swallowed.
    ''' </summary>
    Private Sub Button15_Click(sender As Object, e As EventArgs) Handles Button15.Click

        Try
            Dim parameter As String
            Dim dat As DataSet

            Dim filename As String = "c:\temp\xc\2003.xls"

            ' HDR=Yes turns the first sheet row into column names, so that row is not searched.
            Dim OleDbConnection As New OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" + filename + ";Extended Properties=""Excel 12.0;HDR=Yes;IMEX=2""")
            Dim myDataAdapter As New OleDbDataAdapter("select * from [Sheet1$]", OleDbConnection)

            myDataAdapter.TableMappings.Add("Table", "TestTable")
            dat = New DataSet
            myDataAdapter.Fill(dat)

            Me.DataGridView2.DataSource = dat.Tables(0)

            Dim total As Integer = 0
            ' Every data row under the header is counted.
            For j As Integer = 0 To (Me.DataGridView2.Rows.Count - 1)
                For k As Integer = 0 To (Me.DataGridView2.Columns.Count - 1)
                    Try
                        ' If reading a cell throws, parameter keeps the previous cell's text and
                        ' that text is tested again.
                        parameter = Me.DataGridView2.Item(k, j).Value.ToString
                    Catch ex As Exception

                    End Try

                    ' An empty TextBox3 matches every cell, so total then equals the number of
                    ' cells read.
                    If parameter.Contains(Me.TextBox3.Text) = True Then
                        total += 1
                    End If
                Next
            Next

            MsgBox(total.ToString)

            OleDbConnection.Close()
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Unchecking CheckBox2 from here raises its handler, which only acts when that box becomes
    ''' checked.
    ''' </summary>
    Private Sub CheckBox1_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBox1.CheckedChanged
        If CheckBox1.Checked = True Then
            Me.TextBox3.Enabled = True
            Me.CheckBox2.Checked = False
            Me.CheckBox3.Checked = False
            Me.Label3.Text = ""
        Else
            Me.TextBox3.Text = ""
            Me.TextBox3.Enabled = False
        End If


    End Sub

    ''' <summary>
    ''' Unchecking CheckBox1 raises its handler, whose Else branch clears and disables TextBox3 a
    ''' second time.
    ''' </summary>
    Private Sub CheckBox2_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBox2.CheckedChanged
        If CheckBox2.Checked = True Then
            Me.CheckBox1.Checked = False
            Me.TextBox3.Text = ""
            Me.TextBox3.Enabled = False
        End If
    End Sub

    Private Sub CheckBox2_MouseHover(sender As Object, e As EventArgs) Handles CheckBox2.MouseHover
        ToolTip1.Show("Using this option will only attempt to open the spreadhseet,no detailed searching, good for fast searching of password workbooks", Me.CheckBox2)
    End Sub

    Private Sub CheckBox2_MouseLeave(sender As Object, e As EventArgs) Handles CheckBox2.MouseLeave
        ToolTip1.Hide(Me.CheckBox2)
    End Sub

    Private Sub Form1_LocationChanged(sender As Object, e As EventArgs) Handles Me.LocationChanged

    End Sub

    Private Sub Form1_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        'reize main panel to allow for larger grids.
        Me.Panel1.Width = 0.95 * Me.Width
        ' With a 1000 by 800 form the panel becomes 950 by 480.
        Me.Panel1.Height = 0.6 * Me.Height

    End Sub

    '====================================================================================================
    Private Sub loadlastresults()
        ' last.list is read as an Excel workbook, whose final row holds a header name rather than
        ' a result row.
        Dim programfolder As String = AppDomain.CurrentDomain.BaseDirectory
        Dim savethisas As String = programfolder & "last.list"
        Try
            Dim dat As DataSet

            Dim OleDbConnection As New OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" + savethisas + ";Extended Properties=""Excel 12.0;HDR=Yes;IMEX=2""")
            Dim myDataAdapter As New OleDbDataAdapter("select * from [Sheet1$]", OleDbConnection)

            myDataAdapter.TableMappings.Add("Table", "TestTable")
            dat = New DataSet
            myDataAdapter.Fill(dat)

            Dim total As Integer = dat.Tables(0).Rows.Count

            Dim countrow As Integer = 0
            Dim countcol As Integer = 0
            'add one row to the table to equal the number of rows from the spreadsheet.

            For countrow = 0 To total
                ' Grid rows sit one ahead of the data rows: with total = 3, pass 0 adds a blank
                ' row, passes 1 and 2 copy data rows 0 and 1, and pass 3 reads row 2 as the
                ' header. With total = 0 the header lookup throws and the outer catch leaves the
                ' grid unchanged.
                Dim fromrow As Integer = (countrow - 1)
                If countrow = total Then  'final row = total so get spreadheet name not database
                    Me.DataGridView1.Columns(11).HeaderText = dat.Tables(0).Rows(fromrow).Item(0).ToString
                Else 'read from contents of ..row = total = contents of spreadsheet row name not database.
                    Me.DataGridView1.Rows.Add()
                    ' Only the first fifteen source columns are copied.
                    For countcol = 0 To 14 'Cell length of cells used.
                        Try
                            If countcol <> 4 And countcol <> 6 Then
                                Try
                                    Me.DataGridView1.Rows(countrow).Cells(countcol).Value = dat.Tables(0).Rows(fromrow).Item(countcol).ToString
                                    ' Header numbers are set before the blank first row is
                                    ' removed, so the kept rows show 1, 2 and so on.
                                    Me.DataGridView1.Rows(countrow).HeaderCell.Value = countrow.ToString
                                Catch ex As Exception

                                End Try


                            Else
                                ' Columns 4 and 6 receive True only when the stored text is
                                ' exactly "True"; any other text leaves the cell untouched.
                                If dat.Tables(0).Rows(fromrow).Item(countcol).ToString = "True" Then Me.DataGridView1.Rows(countrow).Cells(countcol).Value = True
                            End If
                        Catch ex As Exception

                        End Try
                    Next
                End If
            Next
            ' Removes the blank row that pass 0 added, because data row -1 could not be read.
            Me.DataGridView1.Rows.RemoveAt(0)

        Catch ex As Exception

        End Try

    End Sub

    Private Sub loadcriteria()
        'excri1 searches etc
        Dim programfolder As String = AppDomain.CurrentDomain.BaseDirectory
        ' The criteria file is named by auto_criteria plus .cri in the program folder and is read
        ' whole as one string.
        Dim savethisas As String = programfolder & auto_criteria & ".cri"
        Dim objFile As StreamReader
        objFile = File.OpenText(savethisas)
        Dim line As String = objFile.ReadToEnd
        objFile.Close()
        ' At least ten pipe-separated fields are required; fewer throws to the caller.
        Dim Words() As String = Split(line, "|")
        ' Each pass assigns the same ten fields, so the loop's result is that of one pass, and any
        ' fields past the tenth are ignored.
        For y As Integer = 0 To UBound(Words)
            incri1 = Words(0)
            incri2 = Words(1)
            incri3 = Words(2)
            incri4 = Words(3)
            incri5 = Words(4)
            excri1 = Words(5)
            excri2 = Words(6)
            excri3 = Words(7)
            excri4 = Words(8)
            excri5 = Words(9)
            crisel = auto_criteria
        Next
    End Sub

End Class

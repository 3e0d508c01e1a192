' Scans a folder tree for .xls workbooks and fills one DataGridView1 row per workbook with file
' and workbook details. RecursiveSearch first collects the files into list, then the loop opens
' each file read-only in its own hidden Excel instance through late-bound COM. When enabled, the
' loop also reads every sheet through the ACE OLE DB provider to test for a search string
' (CheckBox1) or for include/exclude criteria (CheckBox3 or Module1.auto_criteria). Rows, the
' progress bar and the trial limit all depend on the running counters row and filesscanned. After
' the loop the grid is restored, the log is written, and Excel processes started during the scan
' are ended.
Imports System.IO
Imports Microsoft.Win32
Imports System.Security
Imports System.Data.OleDb


Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Private Sub Button8_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button8.Click
        ' An empty starting path ends the handler before the grid or any state is touched.
        If TextBox1.Text = "" Then
            MsgBox("Please select a starting path")
            Exit Sub
        End If

        ' The search string is only required when search is switched on; criteria mode needs no
        ' text here.
        If CheckBox1.Checked = True Then
            If TextBox3.Text = "" Then
                MsgBox("Please enter a Search string")
                Exit Sub
            End If
        End If

        ' With search off, the search column header is blanked so that no old search text stays in
        ' the header.
        If CheckBox1.Checked = True Then
        Else
            DataGridView1.Columns(11).HeaderText = ""
        End If
        ' The grid stays disabled for the whole scan and is enabled again at jump, in the no-files
        ' branch, or by the stop button.
        DataGridView1.Rows.Clear()
        DataGridView1.Enabled = False

        Dim keep As Boolean
        Dim fileEntries As IO.FileInfo()
        ' Late-bound counter of the files found; it sets the progress bar maximum and decides the
        ' no-files branch.
        Dim num As Object
        Dim i As Integer
        Dim passwordprotected As Boolean
        Dim objActiveSheet As Object
        Dim objApp As Object
        Dim objWorkBook As Object
        Dim list As System.Collections.ArrayList
        Dim formulacount As Integer
        Dim sheetnames As System.Collections.ArrayList
        Dim workbookfile As IO.FileInfo
        Dim m As Exception
        Dim link_sources As System.Array
        ' Index of the grid row being filled, and so also the count of rows already kept; the
        ' trial limit is checked against it.
        Dim row As Integer
        ' filesscanned counts every file attempted, kept or not, and is the value shown on the
        ' progress bar.
        Dim filesscanned, link_index, link_count As Integer
        Dim objSheet2 As Excel.Worksheet
        Dim conn As System.Data.OleDb.OleDbConnection
        Dim exception3 As Exception
        Dim exception4 As Exception
        Dim exception1 As Exception
        Dim searchresult As String
        Dim m_criteria1 As Boolean
        Dim m_criteria2 As Boolean
        Dim m_criteria3 As Boolean
        Dim m_criteria4 As Boolean
        Dim m_criteria5 As Boolean
        Dim m_excriteria1 As Boolean
        Dim m_excriteria2 As Boolean
        Dim m_excriteria3 As Boolean
        Dim m_excriteria4 As Boolean
        Dim m_excriteria5 As Boolean
        Dim m_string As String
        Dim exception5 As Exception
        Dim count_number3, count_number4 As Long
        ' The EXCEL processes already running are the user's own: the end of the scan leaves them.
        Dim excelbefore As Integer() = Process.GetProcessesByName("EXCEL").Select(Function(p) p.Id).ToArray()

        ' Italic fonts mark the first 16 columns while a scan runs; the regular font comes back in
        ' the no-files branch, at jump, or through the stop button.
        For i = 0 To 15
            DataGridView1.Columns.Item(i).DefaultCellStyle.Font = New Font(DefaultFont, FontStyle.Italic)
        Next
        Dim myFileInfo As DirectoryInfo
        myFileInfo = New DirectoryInfo(TextBox1.Text)
        ' The result is not needed for the scan itself; GetFiles throws when the starting folder
        ' cannot be read, and that ends the handler with a message.
        Try
            fileEntries = myFileInfo.GetFiles("*.xls")
        Catch m
            MsgBox("Path not found")
            Exit Sub
        End Try

        list = New System.Collections.ArrayList
        ' Created once for the whole scan; each file that opens appends its worksheet names, and
        ' nothing here removes them.
        sheetnames = New System.Collections.ArrayList
        keep = False
        Form5.StartPosition = FormStartPosition.CenterScreen
        ' Form5 is refreshed so it paints before RecursiveSearch blocks the UI thread; it is
        ' disposed right after the search.
        Form5.Show()
        Form5.Refresh()
        Button16.Enabled = True
        Button8.Enabled = False
        ' If RecursiveSearch fails, the error is logged with row still 0 and the scan goes on with
        ' whatever list already holds.
        Try
            RecursiveSearch(TextBox1.Text, list)
        Catch ex21 As Exception
            errlst.Add("Row No:" & row.ToString & ex21.ToString)
        End Try
        Form5.Hide()
        Form5.Dispose()
        Form5 = Nothing
        ' num ends up as the number of entries in list. For example, 120 files found gives 120,
        ' which goes to TextBox4 and the progress bar maximum.
        For Each workbookfile In list
            num = num + 1
        Next

        If num = 0 Then
            ' In auto mode (a non-empty Module1.auto_path) an empty result still produces results
            ' and closes the form, with no message box.
            If Not Module1.auto_path = "" Then
                auto_results()
                Me.Close()
            Else
                MsgBox("No Items found")
                Button16.Enabled = False
                Button8.Enabled = True
                DataGridView1.Enabled = True
                For i = 0 To 15
                    DataGridView1.Columns.Item(i).DefaultCellStyle.Font = New Font(DefaultFont, FontStyle.Regular)
                Next
            End If
            Exit Sub
        End If


        TextBox4.Text = num.ToString
        ' Every branch sets the same maximum; trial mode is limited inside the loop by the number
        ' of rows kept, not here.
        If Module1.trialmode = True Then
            If num > 49 Then
                ProgressBar1.Maximum = num

            Else
                ProgressBar1.Maximum = num

            End If
        Else
            ProgressBar1.Maximum = num

        End If

        DataGridView1.Columns(11).HeaderText = " "
        For Each workbookfile In list

            ' The stop request exits here directly, so none of the steps after jump run; the
            ' stop button has already enabled the grid and Button8 and set the fonts back.
            If stopsearch = True Then
                stopsearch = False
                Form8.Hide()
                Form8.Dispose()
                Form8 = Nothing
                Exit Sub
            End If
            Try
                ' The new row's index must equal row. That holds because row grows only when a row
                ' is kept, and the catch at the end removes the row of a failed file.
                DataGridView1.Rows.Add()

                filesscanned = filesscanned + 1
                DataGridView1.Rows(row).Cells("column1").Value = workbookfile.FullName

                DataGridView1.Rows(row).Cells("column13").Value = workbookfile.Name

                ' FileLen gives the size in bytes, read before Excel opens the file.
                DataGridView1.Rows(row).Cells("column8").Value = FileLen(workbookfile.FullName)
                DataGridView1.Rows(row).Cells("column12").Value = " "
                DataGridView1.Rows(row).HeaderCell.Value = (row + 1).ToString

                ' Reset for each file, so a file that fails before these are set reports 0
                ' formulas and not protected.
                formulacount = 0
                passwordprotected = False
                ' Each file gets a new Excel instance, which is quit and released at the end of
                ' the same pass.
                objApp = CreateObject("Excel.Application")


                objApp.Visible = False
                Try
                    ' Turning off alerts and events keeps dialogs and workbook event code from
                    ' running while the file is inspected.
                    objApp.Application.DisplayAlerts = False
                    objApp.Application.EnableEvents = False

                    ' The dummy password is used only for files that have an open password. For
                    ' those, Open fails, and the catch below recognises the error text and flags
                    ' the file as protected.
                    objWorkBook = objApp.Workbooks.Open(workbookfile.FullName, ReadOnly:=True, Password:="rubbish")

                    For Each objSheet2 In objWorkBook.worksheets
                        sheetnames.Add(objSheet2.Name)
                    Next objSheet2

                    ' LinkSources gives no array when the workbook has no external links. Reading
                    ' Length then throws, the empty catch leaves link_count at 0, and the cell is
                    ' blanked.
                    link_sources = objWorkBook.LinkSources

                    Try
                        link_count = 0
                        ' The loop only counts. For example, three linked sources give link_count
                        ' 3, shown as "3".
                        For link_index = 1 To link_sources.Length

                            link_count = link_count + 1
                        Next
                    Catch ex As Exception
                    End Try


                    DataGridView1.Rows(row).Cells("column15").Value = link_count.ToString
                    If DataGridView1.Rows(row).Cells("column15").Value = "0" Then
                        DataGridView1.Rows(row).Cells("column15").Value = ""
                    End If

                    objActiveSheet = objApp.ActiveSheet

                    ' When CheckBox2 is ticked, all property, search and criteria work is skipped.
                    ' The row then only shows size, link count, formula count 0 and password
                    ' status.
                    If CheckBox2.Checked = False Then
                        Try
                            Dim propertyvalue As String
                            Dim lastsaved As Date

                            ' If the creation date cannot be read, this whole block is skipped, so
                            ' last save time and age stay empty too.
                            Try
                                propertyvalue = objWorkBook.BuiltinDocumentProperties.Item("Creation date").Value.ToString()
                                DataGridView1.Rows(row).Cells("column2").Value = propertyvalue
                                Try
                                    propertyvalue = objWorkBook.BuiltinDocumentProperties.Item("Last save time").Value.ToString()
                                    DataGridView1.Rows(row).Cells("column6").Value = propertyvalue
                                Catch ex21 As Exception
                                    DataGridView1.Rows(row).Cells("column6").Value = DataGridView1.Rows(row).Cells("column2").Value

                                End Try


                                ' The cell text is converted back to a Date. Days counts only
                                ' whole days: a file last saved 10 days and 5 hours ago shows 10.
                                lastsaved = DataGridView1.Rows(row).Cells("column6").Value
                                DataGridView1.Rows(row).Cells("column11").Value = Now.Subtract(lastsaved).Days
                            Catch m20 As Exception
                            End Try

                            ' If Last Author throws, the outer catch sets keep to False. The macro
                            ' flag, sheet count, connections, search and criteria are then all
                            ' skipped for this file.
                            DataGridView1.Rows(row).Cells("column7").Value = objWorkBook.BuiltinDocumentProperties.Item("Last Author").Value
                            DataGridView1.Rows(row).Cells("column3").Value = objWorkBook.HasVBProject
                            ' Sheets also counts chart sheets, unlike the Worksheets loop above.
                            DataGridView1.Rows(row).Cells("column4").Value = objWorkBook.Sheets.Count


                            If DataGridView1.Rows(row).Cells("column4").Value = "0" Then
                                DataGridView1.Rows(row).Cells("column4").Value = ""
                            End If


                            ' A count of zero connections is shown as a single space, not as an
                            ' empty cell.
                            DataGridView1.Rows(row).Cells("column10").Value = objWorkBook.connections.count.ToString
                            If DataGridView1.Rows(row).Cells("column10").Value = "0" Then
                                DataGridView1.Rows(row).Cells("column10").Value = " "
                            End If
                            objActiveSheet = objWorkBook.ActiveSheet
                            For Each sheetname As String In sheetnames
                                Try

                                    ' SpecialCells throws when no cell matches, which leaves
                                    ' formulacount at the 0 set for this file. The call reads
                                    ' the active sheet on every pass of this loop.
                                    formulacount = objActiveSheet.cells.SpecialCells(-4123).Count

                                Catch exception1
                                End Try
                            Next

                            Try
                                ' Set to 1 when any header or cell on any sheet of this file
                                ' contains the search text; cleared again after the result is
                                ' written.
                                Dim thisOneOK As Integer = 0
                                If (CheckBox1.Checked = True) Then
                                    DataGridView1.Columns(11).HeaderText = "Search for *** " + TextBox3.Text + " *** "
                                    For Each sheetname As String In sheetnames
                                        Try
                                            ' With HDR=Yes the first sheet row becomes the column
                                            ' names. That is why the headers are searched as well
                                            ' as the data cells below.
                                            conn = New System.Data.OleDb.OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" + workbookfile.FullName + ";Extended Properties=""Excel 12.0;HDR=Yes;IMEX=2""")
                                            ' Each sheet is addressed as a table named after the
                                            ' sheet with a trailing $.
                                            Dim da2 As OleDbDataAdapter = New OleDbDataAdapter("select * from [" + sheetname + "$]", conn)
                                            da2.TableMappings.Add("Table", "TestTable")
                                            Dim dataSet As DataSet = New DataSet
                                            da2.Fill(dataSet)
                                            ' The sheet data is bound to the hidden DataGridView2
                                            ' and read back cell by cell through the grid.
                                            DataGridView2.DataSource = dataSet.Tables(0)
                                            Dim s5 As Integer
                                            For s5 = 0 To DataGridView2.Columns.Count - 1
                                                Try
                                                    ' If a header cannot be read, m_string keeps the
                                                    ' previous value, which is then tested again.
                                                    m_string = DataGridView2.Columns(s5).HeaderText

                                                Catch exception3
                                                End Try


                                                Try
                                                    ' The match is case-insensitive and looks for the
                                                    ' text anywhere in the value. For example, searching
                                                    ' "tax" matches the header "Total Tax".
                                                    If m_string.ToLower.Contains(TextBox3.Text.ToLower) Then
                                                        thisOneOK = 1
                                                    End If

                                                Catch exception3
                                                End Try

                                            Next s5

                                            Dim ii As Integer
                                            Dim yy1 As Integer
                                            For ii = 0 To DataGridView2.Rows.Count - 1
                                                For yy1 = 0 To DataGridView2.Columns.Count - 1



                                                    Try
                                                        ' A cell whose value cannot be turned into text
                                                        ' leaves m_string as it was for the test below.
                                                        m_string = DataGridView2.Item(yy1, ii).Value.ToString
                                                    Catch exception3
                                                    End Try

                                                    Try
                                                        If m_string.ToLower.Contains(TextBox3.Text.ToLower) Then
                                                            thisOneOK = 1
                                                        End If
                                                    Catch exception3
                                                    End Try
                                                Next yy1
                                            Next ii
                                            ' A sheet that fails to load or read is skipped by the
                                            ' empty catch, and the remaining sheets are still
                                            ' searched.
                                            conn.Close()
                                        Catch exception3
                                        End Try
                                    Next
                                    ' One matching value on any sheet is enough for "Y"; otherwise
                                    ' the file gets "N".
                                    If thisOneOK = 1 Then
                                        searchresult = "Y"
                                    Else
                                        searchresult = "N"

                                    End If

                                    thisOneOK = 0


                                    DataGridView1.Rows(row).Cells("column12").Value = searchresult
                                    If DataGridView1.Rows(row).Cells("column12").Value = "" Then
                                        DataGridView1.Rows(row).Cells("column12").Value = " "
                                    End If
                                End If

                                ' Criteria mode is on when CheckBox3 is ticked or when
                                ' Module1.auto_criteria is not empty. In that mode this column
                                ' shows the criteria result and replaces the search result.
                                If CheckBox3.Checked = True Or Not Module1.auto_criteria = "" Then

                                    ' "N" is the default and is changed to "Y" after the file only
                                    ' when keep ends up True.
                                    DataGridView1.Rows(row).Cells("column12").Value = "N"
                                    ' All ten flags collect matches over every sheet of the file
                                    ' and only decide the result after the sheet loop.
                                    m_criteria1 = False
                                    m_criteria2 = False
                                    m_criteria3 = False
                                    m_criteria4 = False
                                    m_criteria5 = False
                                    m_excriteria1 = False
                                    m_excriteria2 = False
                                    m_excriteria3 = False
                                    m_excriteria4 = False
                                    m_excriteria5 = False
                                    For Each sheetname As String In sheetnames
                                        Try
                                            keep = False
                                            ' Each sheet is loaded the same way as in the search
                                            ' branch, but into DataGridView3.
                                            conn = New System.Data.OleDb.OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" + workbookfile.FullName + ";Extended Properties=""Excel 12.0;HDR=Yes;IMEX=2""")
                                            Dim da32 As OleDbDataAdapter = New OleDbDataAdapter("select * from [" + sheetname + "$]", conn)
                                            da32.TableMappings.Add("Table", "TestTable")
                                            Dim ds3 As DataSet = New DataSet
                                            da32.Fill(ds3)
                                            DataGridView3.DataSource = ds3.Tables(0)
                                            Dim s5 As Integer
                                            For s5 = 0 To DataGridView3.Columns.Count - 1
                                                Try
                                                    m_string = DataGridView3.Columns(s5).HeaderText
                                                Catch exception5
                                                    ' A header that cannot be read is treated as empty
                                                    ' text, so it matches none of the non-empty
                                                    ' criteria.
                                                    m_string = ""
                                                End Try


                                                Try
                                                    ' The non-empty check matters because Contains with
                                                    ' an empty string is always True; without it, an
                                                    ' empty criterion would match every value.
                                                    If m_string.ToLower.Contains(incri1.ToLower.ToString) And incri1.ToString <> "" Then
                                                        m_criteria1 = True
                                                    End If


                                                    If m_string.ToLower.Contains(incri2.ToLower.ToString) And incri2.ToString <> "" Then
                                                        m_criteria2 = True
                                                    End If


                                                    If m_string.ToLower.Contains(incri3.ToLower.ToString) And incri3.ToString <> "" Then
                                                        m_criteria3 = True
                                                    End If


                                                    If m_string.ToLower.Contains(incri4.ToLower.ToString) And incri4.ToString <> "" Then
                                                        m_criteria4 = True
                                                    End If

                                                    ' Criterion 5 only tests values that IsNumeric
                                                    ' accepts, and only when incri5 compares greater
                                                    ' than "0".
                                                    If IsNumeric(m_string) And incri5 > "0" Then
                                                        If m_string > incri5 Then
                                                            m_criteria5 = True
                                                        End If
                                                    End If

                                                    ' Exclude criteria 1 to 4 use the same
                                                    ' case-insensitive containment test as the include
                                                    ' criteria.
                                                    If m_string.ToLower.Contains(excri1.ToLower.ToString) And excri1.ToString <> "" Then
                                                        m_excriteria1 = True
                                                    End If


                                                    If m_string.ToLower.Contains(excri2.ToLower.ToString) And excri2.ToString <> "" Then
                                                        m_excriteria2 = True
                                                    End If


                                                    If m_string.ToLower.Contains(excri3.ToLower.ToString) And excri3.ToString <> "" Then
                                                        m_excriteria3 = True
                                                    End If


                                                    If m_string.ToLower.Contains(excri4.ToLower.ToString) And excri4.ToString <> "" Then
                                                        m_excriteria4 = True
                                                    End If

                                                    If IsNumeric(m_string) And excri5 > "0" Then
                                                        If m_string > excri5 Then
                                                            m_excriteria5 = True
                                                        End If
                                                    End If

                                                Catch exception5
                                                End Try


                                            Next s5

                                            Dim e1 As Integer
                                            Dim f1 As Integer
                                            For e1 = 0 To DataGridView3.Rows.Count - 1
                                                For f1 = 0 To DataGridView3.Columns.Count - 1

                                                    Try
                                                        ' An empty or unreadable cell becomes empty text,
                                                        ' which matches no criterion.
                                                        m_string = DataGridView3.Item(f1, e1).Value.ToString
                                                    Catch exception4
                                                        m_string = ""

                                                    End Try

                                                    ' All checks for one cell share this try. If CLng
                                                    ' below throws, the remaining checks for that cell,
                                                    ' including every exclude check, are skipped.
                                                    Try
                                                        If m_string.ToLower.Contains(incri1.ToLower.ToString) And incri1.ToString <> "" Then
                                                            m_criteria1 = True
                                                        End If


                                                        If m_string.ToLower.Contains(incri2.ToLower.ToString) And incri2.ToString <> "" Then
                                                            m_criteria2 = True
                                                        End If


                                                        If m_string.ToLower.Contains(incri3.ToLower.ToString) And incri3.ToString <> "" Then
                                                            m_criteria3 = True
                                                        End If

                                                        If m_string.ToLower.Contains(incri4.ToLower.ToString) And incri4.ToString <> "" Then
                                                            m_criteria4 = True
                                                        End If


                                                        If IsNumeric(m_string) And incri5 > "0" Then
                                                            ' CLng rounds before the comparison. For example,
                                                            ' "12.5" becomes 12 and "13.5" becomes 14.
                                                            count_number3 = CLng(m_string)
                                                            If count_number3 > incri5 Then
                                                                m_criteria5 = True
                                                            End If
                                                        End If


                                                        If m_string.ToLower.Contains(excri1.ToLower.ToString) And excri1.ToString <> "" Then
                                                            m_excriteria1 = True
                                                        End If


                                                        If m_string.ToLower.Contains(excri2.ToLower.ToString) And excri2.ToString <> "" Then
                                                            m_excriteria2 = True
                                                        End If


                                                        If m_string.ToLower.Contains(excri3.ToLower.ToString) And excri3.ToString <> "" Then
                                                            m_excriteria3 = True
                                                        End If


                                                        If m_string.ToLower.Contains(excri4.ToLower.ToString) And excri4.ToString <> "" Then
                                                            m_excriteria4 = True
                                                        End If

                                                        If IsNumeric(m_string) And excri5 > "0" Then
                                                            count_number4 = CLng(m_string)
                                                            If count_number4 > excri5 Then
                                                                m_excriteria5 = True
                                                            End If
                                                        End If

                                                    Catch exception4
                                                    End Try


                                                Next f1

                                            Next e1
                                            conn.Close()
                                            DataGridView3.Refresh()
                                        Catch exception4
                                        End Try
                                    Next
                                    ' A file is kept when at least one include criterion matched
                                    ' anywhere in it and no exclude criterion matched. For
                                    ' example, incri1 matching a header while excri2 matches one
                                    ' cell gives keep = False.
                                    If m_criteria1 = True Or m_criteria2 = True Or m_criteria3 = True Or m_criteria4 = True Or m_criteria5 = True Then

                                        If (m_excriteria1 = False And m_excriteria2 = False And m_excriteria3 = False And m_excriteria4 = False And m_excriteria5 = False) Then
                                            keep = True
                                        End If
                                    End If

                                    ' Clearing the flags here and at the start of the branch keeps
                                    ' one file's matches from reaching the next file.
                                    m_criteria1 = False
                                    m_criteria2 = False
                                    m_criteria3 = False
                                    m_criteria4 = False
                                    m_criteria5 = False
                                    m_excriteria1 = False
                                    m_excriteria2 = False
                                    m_excriteria3 = False
                                    m_excriteria4 = False
                                    m_excriteria5 = False
                                End If
                            Catch exception4

                            End Try

                        Catch exception1
                            ' An error reading the workbook properties ends the property, search
                            ' and criteria work for this file, and keep becomes False.
                            keep = False
                        End Try
                    Else

                    End If


                Catch m2 As Exception
                    ' The protection check rests on the text of the Excel error message. Any other
                    ' failure in this block sets column14 to "Y".
                    If m2.ToString.Contains("password you supplied is not correct") Then
                        passwordprotected = True


                    Else
                        DataGridView1.Rows(row).Cells("column14").Value = "Y"

                    End If
                    keep = False
                End Try

                ' A count of 0, which includes files that failed or were skipped, is shown as an
                ' empty cell.
                DataGridView1.Rows(row).Cells("column9").Value = formulacount.ToString
                If DataGridView1.Rows(row).Cells("column9").Value = "0" Then
                    DataGridView1.Rows(row).Cells("column9").Value = ""
                End If

                DataGridView1.Rows(row).Cells("column5").Value = passwordprotected

                ' The criteria header is set again for every file, so it replaces any search
                ' header set above.
                If CheckBox3.Checked = True Or Not Module1.auto_criteria = "" Then
                    DataGridView1.Columns(11).HeaderText = "Advanced Criteria"
                    ' A kept file is marked "Y". The trial limit is checked here, and 50 kept rows
                    ' end the scan at jump.
                    If keep = True Then
                        ProgressBar1.Value = filesscanned
                        ProgressBar1.Refresh()
                        DataGridView1.Rows(row).Cells("column12").Value = "Y"
                        row = row + 1
                        If row > 49 And trialmode = True Then
                            ProgressBar1.Value = 1
                            ProgressBar1.Maximum = 1
                            ProgressBar1.Refresh()
                            MsgBox("Trial version limit reached")
                            GoTo jump
                        End If

                    Else

                        ' A file that does not meet the criteria still keeps its row, marked "N",
                        ' and the next file moves to a new row. This branch does not check the
                        ' trial limit.
                        row = row + 1
                        DataGridView1.FirstDisplayedScrollingRowIndex = DataGridView1.RowCount - 1

                        DataGridView1.Refresh()
                        ProgressBar1.Value = filesscanned
                        ProgressBar1.Refresh()
                    End If
                Else
                    ' Without criteria every file keeps its row. With trial mode on, row reaching
                    ' 50 stops the scan at jump.
                    row = row + 1
                    If row > 49 And trialmode = True Then
                        ProgressBar1.Value = 1
                        ProgressBar1.Maximum = 1
                        ProgressBar1.Refresh()
                        MsgBox("Trial version limit reached")
                        GoTo jump
                    End If

                    ProgressBar1.Value = filesscanned
                    ProgressBar1.Refresh()
                    ' Scrolling to the last row keeps the newest result visible while the scan
                    ' runs.
                    DataGridView1.FirstDisplayedScrollingRowIndex = DataGridView1.RowCount - 1

                    DataGridView1.Refresh()

                End If

                ' The two collect-and-wait passes come before the sheet, workbook and application
                ' references are released, and the application is quit before its own reference is
                ' released.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
                ReleaseComObject(objActiveSheet)
                ReleaseComObject(objWorkBook)


                objApp.Quit()


                ReleaseComObject(objApp)

            Catch e7 As Exception
                ' The error goes to msg.log, and the file's unfinished row is dropped so that the
                ' next file takes its place.
                errlst.Add("Row No:" & row.ToString & e7.ToString)
                If DataGridView1.Rows.Count > row Then DataGridView1.Rows.RemoveAt(row)
            End Try

            ' DoEvents lets the UI repaint and lets a stop click set stopsearch, which the next
            ' pass checks.
            System.Windows.Forms.Application.DoEvents()
        Next
' Reached when the loop finishes or when the trial limit is hit; either way the grid, fonts and
' progress bar are restored here.
jump:
        DataGridView1.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        DataGridView1.Refresh()
        DataGridView1.Enabled = True
        For i = 0 To 15
            DataGridView1.Columns.Item(i).DefaultCellStyle.Font = New Font(DefaultFont, FontStyle.Regular)

        Next

        ' Setting both value and maximum to 1 shows the bar as full, whatever count it held
        ' before.
        ProgressBar1.Value = 1
        ProgressBar1.Maximum = 1
        ProgressBar1.Refresh()

        ' In auto mode the results are produced and the form closes without a message; otherwise
        ' the buttons go back to their idle state.
        If Not Module1.auto_path = "" Then
            Call auto_results()
            Me.Close()
        Else
            MsgBox("Search is complete")
            Button16.Enabled = False
            Button8.Enabled = True
        End If
        Call add_to_log()

        Form8.Hide()
        Form8.Dispose()

        Form8 = Nothing
        Dim p8 As Process
        ' This ends the EXCEL processes started since the scan began, the instance still open
        ' when the loop left through jump among them; the user's own are left running.
        For Each p8 In System.Diagnostics.Process.GetProcessesByName("EXCEL")
            If Not excelbefore.Contains(p8.Id) Then p8.Kill()
        Next
    End Sub
End Class

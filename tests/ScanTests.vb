Imports System.IO
Imports OfficeOpenXml

Public Class ScanTests
    ''' <summary>The value of the named column in the row of the file with that name.</summary>
    Private Shared Function Cell(form As Form1, name As String, column As String) As Object
        ' Rows are found by column13, which holds the bare file name. First throws when no row has
        ' that name, which fails the test.
        Return form.DataGridView1.Rows.Cast(Of DataGridViewRow)().First(Function(r) CStr(r.Cells("column13").Value) = name).Cells(column).Value
    End Function

    <Fact>
    Public Sub ScanListsEachWorkbookInTheTreeWithItsDetails()
        Dim folder = NewFolder()
        ' a.xlsx gets one formula, and AddParts adds one connection part and one external-link
        ' relationship. That is why column10 and column15 read "1" for it, while for b.xlsm, which
        ' has neither part, they are blank.
        Make(folder & "/a.xlsx", author:="Alice", formula:="1+1")
        AddParts(folder & "/a.xlsx", "xl/connections.xml", "<connections><connection name=""Query""/></connections>",
                 "xl/externalLinks/_rels/externalLink1.xml.rels", "<Relationships><Relationship Target=""other.xlsx""/></Relationships>")
        ' b.xlsm sits in a subfolder, so finding it shows that the scan walks the whole tree. It
        ' also has macros, two sheets and no Last Author.
        Make(folder & "/sub/b.xlsm", author:=Nothing, macros:=True, formula:="2*2", sheets:={New Object(,) {{"x"}}, New Object(,) {{"y"}}})
        ' msg.log is removed first, so its presence after the form closes proves that this run
        ' wrote it.
        File.Delete(ProgramFolder & "msg.log")
        WithForm1(Sub(form)
                      form.TextBox1.Text = folder
                      form.Button8.PerformClick()
                      Assert.Equal({"Search is complete"}, Messages)
                      ' TextBox4 must show the number of workbooks found, which is 2 (a.xlsx and
                      ' b.xlsm).
                      Assert.Equal("2", form.TextBox4.Text)
                      Assert.Equal(folder & "/sub/b.xlsm", Cell(form, "b.xlsm", "column1"))
                      Assert.Equal(New FileInfo(folder & "/a.xlsx").Length, Cell(form, "a.xlsx", "column8"))
                      Assert.Equal("Alice", Cell(form, "a.xlsx", "column7"))
                      ' Make sets Created to 10 days and 20 hours before now, so column11 is
                      ' expected to hold the whole days, 10.
                      Assert.Equal(10, Cell(form, "a.xlsx", "column11"))
                      ' column4 is the sheet count: 1 here and 2 for b.xlsm.
                      Assert.Equal(1, Cell(form, "a.xlsx", "column4"))
                      Assert.Equal("1", Cell(form, "a.xlsx", "column9"))
                      Assert.Equal("1", Cell(form, "a.xlsx", "column10"))
                      Assert.Equal("1", Cell(form, "a.xlsx", "column15"))
                      ' column3 is False for the plain xlsx and True for the xlsm saved with a VBA
                      ' project.
                      Assert.Equal(False, Cell(form, "a.xlsx", "column3"))
                      Assert.Equal(True, Cell(form, "b.xlsm", "column3"))
                      ' column5 is the password mark; ProtectedWorkbookIsMarkedAndBrokenFileGetsY
                      ' shows it True for a locked file.
                      Assert.Equal(False, Cell(form, "b.xlsm", "column5"))
                      ' A workbook with no Last Author still gets its details.
                      Assert.Equal("", Cell(form, "b.xlsm", "column7"))
                      Assert.Equal(2, Cell(form, "b.xlsm", "column4"))
                      Assert.Equal("1", Cell(form, "b.xlsm", "column9"))
                      ' Zero counts are blanked.
                      Assert.Equal(" ", Cell(form, "b.xlsm", "column10"))
                      ' The two blanked columns differ: column15 becomes an empty string, while
                      ' column10 becomes a single space.
                      Assert.Equal("", Cell(form, "b.xlsm", "column15"))
                  End Sub)
        Assert.True(File.Exists(ProgramFolder & "msg.log"))
    End Sub

    <Fact>
    Public Sub ScanMessagesForMissingPathFolderAndWorkbooks()
        WithForm1(Sub(form)
                      ' Three clicks run in turn: one with TextBox1 empty, one with a path that
                      ' does not exist, and one with an empty new folder. Each adds exactly one
                      ' message, in that order.
                      form.Button8.PerformClick()
                      form.TextBox1.Text = "/no/such/folder"
                      form.Button8.PerformClick()
                      form.TextBox1.Text = NewFolder()
                      form.Button8.PerformClick()
                      Assert.Equal({"Please select a starting path", "Path not found", "No Items found"}, Messages)
                  End Sub)
    End Sub

    <Fact>
    Public Sub ProtectedWorkbookIsMarkedAndBrokenFileGetsY()
        Dim folder = NewFolder()
        ' locked.xlsx is saved with a password. bad.xlsx is plain text under an xlsx name.
        ' gone.xlsx is deleted by the handler below once the first row is added.
        Make(folder & "/locked.xlsx", password:="secret")
        File.WriteAllText(folder & "/bad.xlsx", "not a workbook")
        Make(folder & "/gone.xlsx")
        WithForm1(Sub(form)
                      ' A file that goes while the scan runs is logged and leaves no row behind.
                      AddHandler form.DataGridView1.RowsAdded, Sub() File.Delete(folder & "/gone.xlsx")
                      form.TextBox1.Text = folder
                      form.Button8.PerformClick()
                      ' Only locked.xlsx and bad.xlsx remain as rows.
                      Assert.Equal(2, form.DataGridView1.Rows.Count)
                      Assert.Equal(True, Cell(form, "locked.xlsx", "column5"))
                      ' column14 stays empty for the locked file and reads Y only for bad.xlsx,
                      ' the file that cannot be read as a workbook. That file's detail columns,
                      ' such as column9, are left as empty strings.
                      Assert.Null(Cell(form, "locked.xlsx", "column14"))
                      Assert.Equal(False, Cell(form, "bad.xlsx", "column5"))
                      Assert.Equal("Y", Cell(form, "bad.xlsx", "column14"))
                      Assert.Equal("", Cell(form, "bad.xlsx", "column9"))
                  End Sub)
        ' The log must name the file that vanished during the scan.
        Assert.Contains("gone.xlsx", File.ReadAllText(ProgramFolder & "msg.log"))
    End Sub

    <Fact>
    Public Sub TrialStopsAtFiftyRows()
        Dim folder = NewFolder()
        ' There are 51 workbooks, one more than the 50-row limit, so the limit is what ends the
        ' scan.
        For i = 1 To 51
            Make(folder & "/f" & i & ".xlsx")
        Next
        WithForm1(Sub(form)
                      form.CheckBox2.Checked = True
                      form.TextBox1.Text = folder
                      form.Button8.PerformClick()
                      Assert.Equal("Trial version limit reached", Messages(0))
                      ' The limit message comes first and the grid keeps exactly 50 rows, so the
                      ' 51st file is never listed.
                      Assert.Equal(50, form.DataGridView1.Rows.Count)
                  End Sub)
    End Sub

    <Fact>
    Public Sub FastModeFillsOnlyPathNameAndSize()
        Dim folder = NewFolder()
        Make(folder & "/a.xlsx", author:="Alice")
        WithForm1(Sub(form)
                      form.CheckBox1.Checked = True
                      form.TextBox3.Text = "text"
                      ' Checking CheckBox2 must uncheck CheckBox1 and clear TextBox3, which drops
                      ' the text search that was just set up.
                      form.CheckBox2.Checked = True
                      Assert.False(form.CheckBox1.Checked)
                      Assert.Equal("", form.TextBox3.Text)
                      form.TextBox1.Text = folder
                      form.Button8.PerformClick()
                      Assert.Equal("a.xlsx", Cell(form, "a.xlsx", "column13"))
                      Assert.NotNull(Cell(form, "a.xlsx", "column8"))
                      ' Only name, path and size are filled in. column7, which held the author
                      ' "Alice" in the full scan, stays Nothing, and so does column2.
                      Assert.Null(Cell(form, "a.xlsx", "column7"))
                      Assert.Null(Cell(form, "a.xlsx", "column2"))
                  End Sub)
    End Sub

    <Fact>
    Public Sub StopEndsTheScanBeforeTheNextFile()
        Dim folder = NewFolder()
        For i = 1 To 20
            Make(folder & "/f" & i & ".xlsx")
        Next
        WithForm1(Sub(form)
                      ' The handler clicks Button16 when the third row appears. Exactly three
                      ' rows, Button8 enabled again and no messages show that the scan stopped
                      ' quietly before the next file.
                      AddHandler form.DataGridView1.RowsAdded, Sub() If form.DataGridView1.Rows.Count = 3 Then form.Button16.PerformClick()
                      form.TextBox1.Text = folder
                      form.Button8.PerformClick()
                      Assert.Equal(3, form.DataGridView1.Rows.Count)
                      Assert.True(form.Button8.Enabled)
                      Assert.Empty(Messages)
                  End Sub)
    End Sub

    <Fact>
    Public Sub CommandLineAddsResultsSheetToSaveWorkbook()
        Dim folder = NewFolder()
        Make(folder & "/scan/a.xlsx")
        ' Its sheets are named as this minute's and the next minute's results, so the new sheet's name is taken.
        Make(folder & "/existing.xlsx", sheets:={New Object(,) {{"x"}}, New Object(,) {{"x"}}})
        Using package As New ExcelPackage(New FileInfo(folder & "/existing.xlsx"))
            ' These names use the same dd.MM.yyyy HH.mm form as the results sheet, for now and for
            ' the next minute, so the clash still happens if the minute turns during the run.
            package.Workbook.Worksheets(1).Name = Date.Now.ToString("dd.MM.yyyy HH.mm")
            package.Workbook.Worksheets(2).Name = Date.Now.AddMinutes(1).ToString("dd.MM.yyyy HH.mm")
            package.Save()
        End Using
        ' A process named EXCEL runs through the unattended runs, and the check after the loop
        ' shows they leave it running.
        Dim excel = UserExcel()
        Try
            auto_path = folder & "/scan"
            ' There are three save targets: a new file, the two-sheet workbook, and a path under
            ' new.xlsx. After the first run new.xlsx is a file, so that path cannot be created,
            ' and the failure is expected only in msg.log.
            For Each save In {folder & "/new.xlsx", folder & "/existing.xlsx", folder & "/new.xlsx/no.xlsx"}
                auto_save = save
                ' With auto_path and auto_save set, the form must already be disposed when the
                ' callback runs, meaning it scanned, saved and closed with no input.
                WithForm1(Sub(form) Assert.True(form.IsDisposed))
            Next
            Assert.False(excel.HasExited)
        Finally
            ' These values are shared, so they are cleared in Finally for later tests, and the
            ' EXCEL process is killed even if an assertion fails.
            auto_path = Nothing
            auto_save = Nothing
            excel.Kill()
        End Try
        ' The failed save shows no message; it appears only in the log checked next.
        Assert.Empty(Messages)
        Assert.Contains("new.xlsx/no.xlsx", File.ReadAllText(ProgramFolder & "msg.log"))
        Using package As New ExcelPackage(New FileInfo(folder & "/new.xlsx"))
            Dim sheet = package.Workbook.Worksheets.Single()
            Assert.Matches("^\d\d\.\d\d\.\d{4} \d\d\.\d\d$", sheet.Name)
            Assert.Equal("Path", sheet.Cells("A1").Text)
            Assert.Equal(folder & "/scan/a.xlsx", sheet.Cells("A2").Text)
        End Using
        Using package As New ExcelPackage(New FileInfo(folder & "/existing.xlsx"))
            ' The existing two sheets stay and the results go into a third sheet.
            Assert.Equal(3, package.Workbook.Worksheets.Count)
            Assert.Equal(folder & "/scan/a.xlsx", package.Workbook.Worksheets(3).Cells("A2").Text)
        End Using
    End Sub
End Class

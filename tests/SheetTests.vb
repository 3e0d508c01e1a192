Imports System.IO

Public Class SheetTests
    Private Shared Function Column12(form As Form1) As String()
        ' Rows are sorted by file name, so the a-, b-, c- and d- prefixes fix the order of the
        ' expected Y and N values.
        Return form.DataGridView1.Rows.Cast(Of DataGridViewRow)().OrderBy(Function(r) CStr(r.Cells("column13").Value)).Select(Function(r) CStr(r.Cells("column12").Value)).ToArray()
    End Function

    <Fact>
    Public Sub TextSearchFindsTextInHeaderOrCellOfAnySheetInAnyCase()
        Dim folder = NewFolder()
        ' a-cell holds the needle only in a data cell of its second sheet. b-header holds it only
        ' in a header, inside "Needles". c-none holds it nowhere.
        Make(folder & "/a-cell.xlsx", sheets:={New Object(,) {{"Name"}, {"x"}}, New Object(,) {{"Name"}, {"a NeedLe here"}}})
        Make(folder & "/b-header.xlsx", sheets:={New Object(,) {{"Needles"}, {"x"}}})
        Make(folder & "/c-none.xlsx", sheets:={New Object(,) {{"Name"}, {"hay"}}})
        WithForm1(Sub(form)
                      form.CheckBox1.Checked = True
                      form.TextBox1.Text = folder
                      ' The first scan, with CheckBox1 on and no search text, gives only the
                      ' prompt for a search string. The second scan runs the search.
                      form.Button8.PerformClick()
                      ' Upper-case NEEDLE must still match "NeedLe" and "Needles", so the search
                      ' ignores case.
                      form.TextBox3.Text = "NEEDLE"
                      form.Button8.PerformClick()
                      Assert.Equal({"Please enter a Search string", "Search is complete"}, Messages)
                      Assert.Equal({"Y", "Y", "N"}, Column12(form))
                      ' The header includes the search text and ends with a space.
                      Assert.Equal("Search for *** NEEDLE *** ", form.DataGridView1.Columns(11).HeaderText)
                  End Sub)
    End Sub

    ''' <summary>Criteria made in Form6: include "alpha", include over 100, exclude "beta".</summary>
    Private Shared Sub EnterCriteria(name As String)
        OnDialog = Sub(dialog)
                       Dim criteria = DirectCast(dialog, Form6)
                       criteria.ComboBox1.Text = name
                       ' Only fields 0, 4 and 5 are set. The saved file checked below splits on
                       ' "|" into ten fields, ALPHA, four blanks, 100, beta and then blanks, with
                       ' these values at those indexes.
                       criteria.Fields(0).Text = "ALPHA"
                       criteria.Fields(4).Text = "100"
                       criteria.Fields(5).Text = "beta"
                   End Sub
    End Sub

    <Fact>
    Public Sub AdvancedCriteriaKeepIncludeMatchesWithoutExcludeMatchOnAnySheet()
        Dim folder = NewFolder()
        ' Against the criteria, a-include matches alpha regardless of case. b-excluded matches
        ' alpha but has "Beta" as a header on its second sheet. c-number holds 500, which is over
        ' 100. d-small holds only 50.
        Make(folder & "/a-include.xlsx", sheets:={New Object(,) {{"Name"}, {"alpha one"}}})
        Make(folder & "/b-excluded.xlsx", sheets:={New Object(,) {{"Name"}, {"alpha"}}, New Object(,) {{"Beta"}, {"x"}}})
        Make(folder & "/c-number.xlsx", sheets:={New Object(,) {{"Name"}, {500}}})
        Make(folder & "/d-small.xlsx", sheets:={New Object(,) {{"Name"}, {50}}})
        EnterCriteria("tests-set")
        WithForm1(Sub(form)
                      ' Checking CheckBox3 shows Form6, where OnDialog enters the criteria. The
                      ' set's name then appears in Label3 and in crisel, and its values in incri1,
                      ' incri5 and excri1.
                      form.CheckBox3.Checked = True
                      Assert.Equal("tests-set", form.Label3.Text)
                      Assert.Equal("ALPHA||||100|beta||||", File.ReadAllText(ProgramFolder & "tests-set.cri"))
                      Assert.Equal({"tests-set", "ALPHA", "100", "beta"}, {crisel, incri1, incri5, excri1})
                      form.TextBox1.Text = folder
                      form.Button8.PerformClick()
                      ' In file-name order the result is Y, N, Y, N: a file is kept when an
                      ' include criterion matches and no exclude criterion matches on any sheet.
                      Assert.Equal({"Y", "N", "Y", "N"}, Column12(form))
                      Assert.Equal("Advanced Criteria", form.DataGridView1.Columns(11).HeaderText)
                  End Sub)
        Dim chosen As String = Nothing
        OnDialog = Sub(dialog)
                       Dim criteria = DirectCast(dialog, Form6)
                       ' Selecting the saved set by name must reload its ten fields into Form6,
                       ' and chosen captures them to compare with the saved file.
                       criteria.ComboBox1.SelectedItem = "tests-set"
                       chosen = String.Join("|", From field In criteria.Fields Select field.Text)
                   End Sub
        Answer = "Cancel"
        WithForm1(Sub(form)
                      ' With Answer set to Cancel, checking CheckBox3 must leave no set chosen and
                      ' the box unchecked.
                      form.CheckBox3.Checked = True
                      Assert.Equal("", crisel)
                      Assert.False(form.CheckBox3.Checked)
                  End Sub)
        Assert.Equal("ALPHA||||100|beta||||", chosen)
        Try
            auto_path = folder
            ' The set is named only through auto_criteria, and crisel is cleared, so the
            ' unattended run has to load the saved criteria itself.
            auto_criteria = "tests-set"
            auto_save = folder & "/results.xlsx"
            crisel = ""
            WithForm1(Sub(form) Assert.True(form.IsDisposed))
        Finally
            auto_path = Nothing
            auto_criteria = Nothing
            auto_save = Nothing
        End Try
        Using package As New OfficeOpenXml.ExcelPackage(New FileInfo(folder & "/results.xlsx"))
            Dim sheet = package.Workbook.Worksheets(1)
            Assert.Equal("Advanced Criteria", sheet.Cells("L1").Text)
            ' Rows 2 to 5 of the saved sheet hold the four files. Sorting them by column 13, the
            ' file name, and reading column 12 gives the same Y, N, Y, N as the grid.
            Assert.Equal({"Y", "N", "Y", "N"}, Enumerable.Range(2, 4).OrderBy(Function(r) sheet.Cells(r, 13).Text).Select(Function(r) sheet.Cells(r, 12).Text))
        End Using
    End Sub

    <Fact>
    Public Sub SavedListLoadsBackWithSearchHeaderAndCheckBoxes()
        Dim folder = NewFolder()
        Make(folder & "/a.xlsx", sheets:={New Object(,) {{"pin"}}})
        ' b.xlsm is saved with macros so that its True check box can be compared after the list is
        ' loaded back.
        Make(folder & "/b.xlsm", macros:=True)
        Dim list = folder & "/list.xlsx"
        Dim scanned As String()() = Nothing
        ' With Answer set to Save, Button15 writes the list to SaveFileDialog1's file. The EXCEL
        ' process started here must still be running afterwards.
        Answer = "Save"
        Dim excel = UserExcel()
        WithForm1(Sub(form)
                      form.CheckBox1.Checked = True
                      form.TextBox3.Text = "pin"
                      form.TextBox1.Text = folder
                      form.Button8.PerformClick()
                      scanned = Rows(form)
                      form.SaveFileDialog1.FileName = list
                      form.Button15.PerformClick()
                  End Sub)
        Assert.False(excel.HasExited)
        excel.Kill()
        Assert.True(File.Exists(list))
        Answer = "Open"
        WithForm1(Sub(form)
                      form.OpenFileDialog1.FileName = list
                      ' With Answer set to Open, Button18 loads the list named in OpenFileDialog1,
                      ' and the grid must match the scanned rows cell for cell.
                      form.Button18.PerformClick()
                      Assert.Equal(scanned, Rows(form))
                      Assert.Equal("Search for *** pin *** ", form.DataGridView1.Columns(11).HeaderText)
                      Assert.Equal(True, form.DataGridView1.Rows.Cast(Of DataGridViewRow)().Single(Function(r) r.Cells("column13").Value = "b.xlsm").Cells("column3").Value)
                      ' Cancel keeps the list; a file that is no list says so.
                      form.OpenFileDialog1.FileName = folder & "/a.xlsx"
                      Answer = "Cancel"
                      form.Button18.PerformClick()
                      ' With Answer set to Cancel the grid keeps the loaded list. The next Open on
                      ' a.xlsx, which is not a saved list, ends with "Error opening".
                      Assert.Equal(scanned, Rows(form))
                      Answer = "Open"
                      form.Button18.PerformClick()
                  End Sub)
        Assert.Equal("Error opening", Messages.Last())
    End Sub

    ''' <summary>The grid's cells 0 to 14 as text, False check boxes as blank.</summary>
    Private Shared Function Rows(form As Form1) As String()()
        ' Null cells become "", so the rows compare as plain strings, and Assert.Equal checks the
        ' jagged arrays element by element.
        Return form.DataGridView1.Rows.Cast(Of DataGridViewRow)().Select(
            Function(r) Enumerable.Range(0, 15).Select(Function(i) If(r.Cells(i).Value, "").ToString().Replace("False", "")).ToArray()).ToArray()
    End Function

    <Fact>
    Public Sub LastResultsAreSavedOnCloseAndOfferedAtNextStart()
        Dim folder = NewFolder()
        Make(folder & "/a.xlsx")
        Dim scanned As String()() = Nothing
        WithForm1(Sub(form)
                      form.TextBox1.Text = folder
                      form.Button8.PerformClick()
                      scanned = Rows(form)
                  End Sub)
        ' Closing the form after a scan must write last.list in the program folder.
        Assert.True(File.Exists(ProgramFolder & "last.list"))
        Answer = "Yes"
        ' With keepLastList, the next start must ask "Load last results?", and answering Yes must
        ' bring back the same rows.
        WithForm1(Sub(form) Assert.Equal(scanned, Rows(form)), keepLastList:=True)
        Assert.Equal("Load last results?", Messages(0))
    End Sub

    <Fact>
    Public Sub QueryButtonsShowTheirFixedWorkbookSheet()
        Make("/temp/xc/test3.xls", sheets:={New Object(,) {{"Item", "Qty"}, {"pen", 3}}})
        Make("/temp/xd/test1.xlsm", sheets:={New Object(,) {{"Code"}, {"x1"}, {"x2"}}})
        Using package As New OfficeOpenXml.ExcelPackage(New FileInfo("/temp/xc/test3.xls"))
            ' The first sheet of test3.xls is renamed Workbook, the sheet that Button4 is expected
            ' to show.
            package.Workbook.Worksheets(1).Name = "Workbook"
            package.Save()
        End Using
        WithForm1(Sub(form)
                      form.Button4.PerformClick()
                      ' DataGridView2 takes the sheet's first row as headers, so Qty is column 1
                      ' and "pen" is the first data row. Likewise "x2" is the second data row
                      ' under Code.
                      Assert.Equal("Qty", form.DataGridView2.Columns(1).HeaderText)
                      Assert.Equal("pen", form.DataGridView2(0, 0).Value)
                      form.Button5.PerformClick()
                      Assert.Equal("Code", form.DataGridView2.Columns(0).HeaderText)
                      Assert.Equal("x2", form.DataGridView2(0, 1).Value)
                  End Sub)
    End Sub
End Class

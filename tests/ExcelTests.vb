Imports System.IO

Public Class ExcelTests
    ''' <summary>Scans a folder holding a.xlsx (author Tester, A1 "x") and selects its row.</summary>
    Private Shared Sub ScanAndSelect(form As Form1, folder As String)
        form.TextBox1.Text = folder
        form.Button8.PerformClick()
        ' Selecting cell (0, 0) makes the one scanned row current. The open, properties and export
        ' clicks that follow in these tests act on that row.
        form.DataGridView1.CurrentCell = form.DataGridView1(0, 0)
    End Sub

    ''' <summary>What Excel's window showed while body ran: the stand-in's standard output.</summary>
    Private Shared Function ExcelWindow(body As Action) As String
        ' Console output is redirected only while body runs. The Finally block restores it even
        ' when an assertion inside body fails, so later tests do not write into this writer.
        Dim original = Console.Out
        Dim window As New StringWriter()
        Console.SetOut(window)
        Try
            body()
        Finally
            Console.SetOut(original)
        End Try
        Return window.ToString()
    End Function

    <Fact>
    Public Sub OpenButtonsShowTheSelectedWorkbookInExcel()
        Dim folder = NewFolder()
        Make(folder & "/a.xlsx", sheets:={New Object(,) {{"shown"}}})
        ' Each button is given as a function of the form, so the same scan, select and click steps
        ' run once per button.
        For Each button In {Function(f As Form1) f.Button10, Function(f As Form1) f.Button20}
            Dim window = ExcelWindow(Sub() WithForm1(Sub(form)
                                                         ScanAndSelect(form, folder)
                                                         button(form).PerformClick()
                                                     End Sub))
            ' The window text must show the workbook's full path, a newline, and then its A1 value
            ' "shown".
            Assert.Contains(folder & "/a.xlsx" & Environment.NewLine & "shown", window)
        Next
    End Sub

    <Fact>
    Public Sub PropertiesListTheDocumentPropertiesOrSayErrorOpening()
        Dim folder = NewFolder()
        Make(folder & "/a.xlsx")
        WithForm1(Sub(form)
                      ' With no row selected there is nothing to show.
                      form.Button19.PerformClick()
                      ScanAndSelect(form, folder)
                      form.Button19.PerformClick()
                      ' Deleting the file before the third click makes that click fail to open it,
                      ' which produces the "Error opening" message checked below.
                      File.Delete(folder & "/a.xlsx")
                      form.Button19.PerformClick()
                  End Sub)
        ' The indexes are worked out like this: Messages(0) is the scan's message, so the first
        ' click with no row selected must add nothing, Messages(1) is the properties text and
        ' Messages(2) is the failure.
        Assert.Contains(vbCrLf & "Last Author : Tester" & vbCrLf, Messages(1))
        Assert.Matches("Creation Date : \d", Messages(1))
        Assert.Equal("Error opening", Messages(2))
    End Sub

    <Fact>
    Public Sub ExportShowsTheGridInANewWorkbook()
        Dim folder = NewFolder()
        Make(folder & "/a.xlsx")
        Dim window = ExcelWindow(Sub() WithForm1(Sub(form)
                                                     ScanAndSelect(form, folder)
                                                     form.Button11.PerformClick()
                                                 End Sub))
        ' The exported book is named Book1 and starts with a tab-separated header row that begins
        ' with Path and Created. The next check finds the scanned path at the start of a data row.
        Assert.Contains("Book1" & Environment.NewLine & "Path" & vbTab & "Created" & vbTab, window)
        Assert.Contains(Environment.NewLine & folder & "/a.xlsx" & vbTab, window)
    End Sub

    <Fact>
    Public Sub TestButtonsShowCellA1AndCountMatchingCells()
        ' These fixed paths under /temp are the workbooks the test buttons read. Button2, Button6
        ' and Button7 are expected to show their A1 values in this order.
        Make("/temp/xc/test2.xls", sheets:={New Object(,) {{"two"}}})
        Make("/temp/xc1/test.xlsx", sheets:={New Object(,) {{"one"}}})
        Make("/temp/test4.xlsx", sheets:={New Object(,) {{"four"}}})
        Make("/temp/xc/2003.xls", sheets:={New Object(,) {{"Name", "Note"}, {"pin", "no"}, {"a pin", "pin"}}})
        Answer = "Cancel"
        WithForm1(Sub(form)
                      form.Button2.PerformClick()
                      form.Button6.PerformClick()
                      form.Button7.PerformClick()
                      form.CheckBox1.Checked = True
                      form.TextBox3.Text = "pin"
                      form.Button15.PerformClick()
                  End Sub)
        Assert.Equal({"two", "one", "four"}, Messages.Take(3))
        ' Exactly three cells across these workbooks contain "pin": "pin", "a pin" and the Note
        ' cell "pin". "Name", "Note", "no" and the other A1 values do not.
        Assert.Contains("3", Messages)
    End Sub
End Class

' Opens in Excel the workbook whose path is in the first column of the selected grid row, exports
' the whole grid to a new Excel worksheet, and shows a second form as a dialog before updating a
' label from the trialmode flag. Excel is driven through late-bound COM calls, so member names are
' resolved only at run time. DataGridView1 feeds both Excel actions, and Label2 shows the mode
' once the dialog closes.
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents DataGridView1 As System.Windows.Forms.DataGridView

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub Button10_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button10.Click
        ' Under resume-next handling a failed GetObject does not throw but sets Err, which the
        ' branch below tests to choose between reusing a running Excel and creating a new one.
        On Error Resume Next
        Dim xlApp = GetObject(, "Excel.Application")
        If Err.Number = 0 Then
            Dim currentrow = DataGridView1.CurrentRow.Index
            Dim excelapp = GetObject(, "Excel.Application")
            excelapp.Visible = True
            ' The workbook path comes from column 0 of the current row and is opened read-only.
            excelapp.Workbooks.Open(DataGridView1.Item(0, currentrow).Value, [ReadOnly]:=True)

            excelapp.appactivate.caption
            excelapp.showme
        Else
            Dim currentrow2 = DataGridView1.CurrentRow.Index
            Dim excelapp = CreateObject("Excel.Application")
            excelapp.Visible = True
            excelapp.Workbooks.Open(DataGridView1.Item(0, currentrow2).Value, [ReadOnly]:=True)

            excelapp.appactivate.caption
            excelapp.showme
        End If
        Err.Clear()
        xlApp = Nothing
    End Sub

    ''' <summary>
    ''' The sheet is filled while Excel is hidden and is shown only at the end, so the user sees the
    ''' finished sheet.
    ''' </summary>
    Private Sub Button11_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button11.Click
        Dim excelapp = CreateObject("Excel.Application")
        With excelapp
            .Visible = False
            Dim workbook = .Workbooks.Add
            Dim sheet1 = excelapp.activesheet

            ' The header row is written for a fixed set of grid columns 0 to 14, placed in sheet
            ' columns 1 to 15.
            sheet1.Cells(1, 1).value = DataGridView1.Columns(0).HeaderText
            sheet1.Cells(1, 2).value = DataGridView1.Columns(1).HeaderText
            sheet1.Cells(1, 3).value = DataGridView1.Columns(2).HeaderText
            sheet1.Cells(1, 4).value = DataGridView1.Columns(3).HeaderText
            sheet1.Cells(1, 5).value = DataGridView1.Columns(4).HeaderText
            sheet1.Cells(1, 6).value = DataGridView1.Columns(5).HeaderText
            sheet1.Cells(1, 7).value = DataGridView1.Columns(6).HeaderText
            sheet1.Cells(1, 8).value = DataGridView1.Columns(7).HeaderText
            sheet1.Cells(1, 9).value = DataGridView1.Columns(8).HeaderText
            sheet1.Cells(1, 10).value = DataGridView1.Columns(9).HeaderText
            sheet1.Cells(1, 11).value = DataGridView1.Columns(10).HeaderText
            sheet1.Cells(1, 12).value = DataGridView1.Columns(11).HeaderText
            sheet1.Cells(1, 13).value = DataGridView1.Columns(12).HeaderText
            sheet1.Cells(1, 14).value = DataGridView1.Columns(13).HeaderText
            sheet1.Cells(1, 15).value = DataGridView1.Columns(14).HeaderText
            For i = 0 To DataGridView1.Rows.Count - 1
                For j = 0 To DataGridView1.Columns.Count - 1
                    ' Grid cell (j, i) lands in sheet cell (i + 2, j + 1), so grid row 0, column 0
                    ' goes to sheet row 2, column 1, below the headers.
                    sheet1.Cells(i + 2, j + 1).value = DataGridView1.Item(j, i).Value
                Next j
            Next i
            ' Sheet columns 1 to 20 are autofitted whatever the grid's column count.
            For i = 1 To 20
                sheet1.columns(i).autofit()
            Next i
            ' Data starts at sheet row 2, so three grid rows fill sheet rows 2 to 4 and lastrow is
            ' 4.
            Dim lastrow = DataGridView1.Rows.Count + 1
            Dim linkaddress As String
            For i = 2 To lastrow
                ' Each first-column value becomes the hyperlink address of its own cell.
                linkaddress = sheet1.cells(i, 1).value
                sheet1.Hyperlinks.Add(sheet1.cells(i, 1), linkaddress)
            Next i
            Dim thefolder = AppDomain.CurrentDomain.BaseDirectory
            ' The background image is wm.jpg from the application's base directory.
            sheet1.SetBackgroundPicture(Filename:=thefolder & "\wm.jpg")
            excelapp.Visible = True
        End With
    End Sub

    Private Sub Button12_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button12.Click
        Form2.ShowDialog()
        ' trialmode is read after ShowDialog returns, so the label reflects any change made while
        ' the dialog was open.
        If trialmode = False Then
            Label2.Text = ""
        Else
            Label2.Text = "Trial Mode"
        End If
    End Sub
End Class

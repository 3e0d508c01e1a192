' On closing, copies the first 16 columns of each DataGridView1 row into a hidden Excel workbook
' through late-bound COM and saves it as last.list in the application's base directory, while
' Form4 is shown centered. Any exception is discarded, so Form4 is always disposed at the end.
Imports System.Data.OleDb
Imports System.Data.DataTable
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Private Sub Form1_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Dim r As Integer

        ' Refresh makes Form4 paint before the Excel work starts and holds up the thread.
        Form4.StartPosition = FormStartPosition.CenterScreen
        Form4.Show()
        Form4.Refresh()

        Dim appPath, xlsName As String
        Dim app As Object
        Dim wkb As Object
        Dim sht As Object
        Try


            app = CreateObject("Excel.Application")
            app.Visible = False

            wkb = app.Workbooks.Add
            sht = app.activesheet
            sht.Cells(1, 1).value = " "
            sht.Cells(1, 2).value = " "
            sht.Cells(1, 3).value = " "
            sht.Cells(1, 4).value = " "
            sht.Cells(1, 5).value = " "
            sht.Cells(1, 6).value = " "
            sht.Cells(1, 7).value = " "
            sht.Cells(1, 8).value = " "
            sht.Cells(1, 9).value = " "
            sht.Cells(1, 10).value = " "
            sht.Cells(1, 11).value = " "
            sht.Cells(1, 12).value = " "
            sht.Cells(1, 13).value = " "
            sht.Cells(1, 14).value = " "
            sht.Cells(1, 15).value = " "
            sht.Cells(1, 16).value = " "
            For i As Integer = 0 To DataGridView1.Rows.Count - 1
                r = i + 1
                For ii As Integer = 0 To 15
                    ' Grid row i goes to sheet row i + 2, below the blank placeholder row 1.
                    sht.Cells(r + 1, ii + 1).value = DataGridView1.Item(ii, i).Value
                Next

            Next
            ' With 3 grid rows r ends at 3, data fills sheet rows 2 to 4, and the header lands on
            ' row 5; with no rows it lands on row 2.
            r += 2
            sht.Cells(r, 1).value = DataGridView1.Columns.Item(11).HeaderText

            appPath = System.AppDomain.CurrentDomain.BaseDirectory
            xlsName = appPath + "last.list"
            ' A failed delete, such as a missing file, is ignored.
            Try
                Kill(xlsName)
            Catch ex As Exception
            End Try

            wkb.SaveAs(Filename:=xlsName)

            wkb.close
            wkb = Nothing
            ReleaseComObject(sht)
            ReleaseComObject(wkb)
            app.Quit
            app = Nothing
            ReleaseComObject(app)
            For Each Process As Process In Diagnostics.Process.GetProcessesByName("EXCEL")
            Next


        Catch ex As Exception

        End Try

        Form4.Hide()
        Form4.Dispose()
        Form4 = Nothing
    End Sub

End Class

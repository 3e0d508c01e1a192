Imports System.Version
Imports System.Data.OleDb


Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Both query buttons bind their result here, so each click replaces the grid's rows.
    ''' </summary>
    Friend WithEvents DataGridView2 As System.Windows.Forms.DataGridView

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Dim oExcel As Excel.Application
        Dim oBook As Excel.Workbook
        Dim oSheet As Excel.Worksheet
        Dim oRange As Excel.Range

        ' Create new instance of Excel
        oExcel = CreateObject("Excel.Application")
        'If you do not specify "", the following error occurs: "A call to an OLE server has failed" 
        ' Make it visible (optional)
        oExcel.Visible = True

        ' Open Book1
        oBook = oExcel.Workbooks.Open("c:\temp\xc\test2.xls")
        ' Get a reference to Sheet1
        oSheet = CType(oBook.Worksheets(1), Excel.Worksheet)
        ' Get a reference to cell A1
        oRange = CType(oSheet.Range("A1"), Excel.Range)
        ' Show the current value in the cell
        MsgBox(oRange.Value)

    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        Dim oXLApp As Excel.Application
        Dim oWkBk As Excel.Workbook
        Dim oWkSht As Excel.Worksheet

        ' Errors from here on set Err instead of throwing, so a failed GetObject can be tested
        ' below. Later failures are skipped silently too.
        On Error Resume Next

        'Get a reference to the active instance of Excel.
        oXLApp = CType(GetObject(, "Excel.Application"), Excel.Application)

        ' A nonzero Err.Number means GetObject found no running Excel, so a new instance is
        ' started.
        If Err.Number Then
            'The active instance is not available, so create one.
            oXLApp = CType(CreateObject("Excel.Application"), Excel.Application)
        End If

        oXLApp.Workbooks.Open(FileName:="C:\temp\xc\test4.xls")

        'Determine whether to reference the ActiveWorkbook object or ActiveWorkbook.ActiveSheet object.
        If Val(oXLApp.Application.Version) >= 8 Then
            'Excel 97/2000 active sheet can be a Worksheet object.
            oWkSht = CType(oXLApp.ActiveSheet, Excel.Worksheet)
        Else
            'Excel 95 active sheet is a Worksheet object..
            oWkSht = CType(oXLApp, Excel.Worksheet)
        End If

        ' The workbook opened above is the active one; False closes it without saving changes.
        oXLApp.ActiveWorkbook.Close(False)

        'Close Excel.
        oXLApp.Quit()

        'Release object references.
        oWkSht = Nothing
        oXLApp = Nothing
    End Sub

    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
        Try
            ' Jet 4.0 with "Excel 8.0" reads only the older .xls format.
            Dim oConn As New OleDbConnection("provider=Microsoft.Jet.OLEDB.4.0; Data Source='c:\temp\xc\test3.xls'; " + _
            "Extended Properties=Excel 8.0;")
            ' In this provider a "$" suffix names a whole worksheet, here the sheet called
            ' "Workbook".
            Dim oDA As New OleDbDataAdapter("select * from [Workbook$]", oConn)
            ' Fill names its first table "Table"; this mapping renames it "TestTable". Tables(0)
            ' still picks it by position.
            oDA.TableMappings.Add("Table", "TestTable")
            Dim oDS As New DataSet
            oDA.Fill(oDS)
            DataGridView2.DataSource = oDS.Tables(0)
            oConn.Close()
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try

    End Sub

    Private Sub Button5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button5.Click
        Try
            ' ACE 12.0 with "Excel 12.0" is needed for .xlsm/.xlsx. HDR=Yes treats row 1 as column
            ' names, not data.
            Dim oConn As New OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source='c:\temp\xd\test1.xlsm';" + _
                                             "Extended Properties=""Excel 12.0;HDR=Yes;IMEX=2""")
            Dim oDA As New OleDbDataAdapter("select * from [Sheet1$]", oConn)
            oDA.TableMappings.Add("Table", "TestTable")
            Dim oDS As New DataSet
            oDA.Fill(oDS)
            DataGridView2.DataSource = oDS.Tables(0)
            oConn.Close()
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try

    End Sub

    Private Sub Button6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button6.Click
        Dim oExcel As Excel.Application
        Dim oBook As Excel.Workbook
        Dim oSheet As Excel.Worksheet
        Dim oRange As Excel.Range
        ' Create new instance of Excel
        oExcel = CreateObject("Excel.Application") '"Excel.Application" creates the workbook
        ' We do not need the window visible
        oExcel.Visible = False
        ' Open a Workbook
        oBook = oExcel.Workbooks.open(FileName:="C:\temp\xc1\test.xlsx")
        ' Get a reference to the sheet we are seeking
        oSheet = CType(oBook.ActiveSheet, Excel.Worksheet)
        ' Show the current value in the first cell (row=1, column=1)
        MsgBox(oSheet.Cells(1, 1).Value)
        ' Releasing objects
        oRange = Nothing
        oSheet = Nothing
        oBook = Nothing
        ' Quit Excel
        oExcel.Quit()
        oExcel = Nothing
    End Sub

    ''' <summary>
    ''' Plain Object variables make every Excel call late-bound and resolved only at run time.
    ''' </summary>
    Private Sub Button7_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button7.Click
        Dim oRange As Object
        Dim oSheet As Object
        Dim oBook As Object
        Dim oExcel As Object

        oExcel = CreateObject("Excel.Application")

        oExcel.Visible = False

        'Open a Workbook
        oBook = oExcel.Workbooks.open("c:\temp\test4.xlsx")
        'Specify Which Sheet
        oSheet = oBook.ActiveSheet()
        'Show the data in Cell 1,1.
        MsgBox(oSheet.Cells(1, 1).Value)

        'Release objects and quit Excel.
        oRange = Nothing
        oSheet = Nothing
        oBook = Nothing
        ' Quit comes before dropping the reference, so the hidden Excel process does not stay
        ' running.
        oExcel.Quit()
        oExcel = Nothing

    End Sub
   
End Class

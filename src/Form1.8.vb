Imports Microsoft.Office.Interop
Imports System.IO.Path
Imports Microsoft.Office.Interop.Excel

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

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
    Private Sub Button20_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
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

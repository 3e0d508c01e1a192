' Sets the shared stopsearch flag, gathers criteria, writes an error log and moves the 16-column
' grid to and from spreadsheet files. Saving drives an Excel instance by late binding. It writes a
' row of blank headers, then one worksheet row per grid row, then column 11's header text. Loading
' reads Sheet1 back through the ACE OLE DB provider and undoes that layout, so the two must stay
' in step. Another button opens the workbook whose path is in column 0 of the selected row and
' lists its built-in document properties.
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Friend WithEvents Button8 As System.Windows.Forms.Button
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents TextBox4 As System.Windows.Forms.TextBox
    ''' <summary>
    ''' Both dialogs open in the application's base folder, the same folder that holds msg.log.
    ''' </summary>
    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog

    Private Sub Button16_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button16.Click

        ' Turns off auto-sizing, sets a regular default font on columns 0 to 15 and enables the
        ' grid; Button16_MouseDown repeats these steps, so a change here belongs there too.
        Me.DataGridView1.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.None
        For i As Integer = 0 To 15
            Me.DataGridView1.Columns(i).DefaultCellStyle.Font = New System.Drawing.Font(DefaultFont, FontStyle.Regular)
        Next i
        Me.DataGridView1.Enabled = True
        Me.DataGridView1.Refresh()

        Form8.StartPosition = FormStartPosition.CenterScreen
        Form8.Show()
        Form8.Refresh()

        ' Button16 stays disabled after one press and Button8 becomes usable; nothing in this file
        ' enables Button16 again.
        stopsearch = True
        Me.Button16.Enabled = False
        Me.Button8.Enabled = True
    End Sub

    Private Sub CheckBox3_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox3.CheckedChanged

        ' Unchecking only clears Label3. Checking clears TextBox3, unchecks CheckBox1 and shows
        ' Form6 modally, then reads crisel. An empty crisel unchecks CheckBox3 again, which
        ' re-enters this handler through the first branch.
        If Me.CheckBox3.Checked = False Then
            Me.Label3.Text = ""
        Else
            Me.TextBox3.Text = ""
            Me.CheckBox1.Checked = False
            Form6.ShowDialog()
            If crisel = "" Then
                Me.CheckBox3.Checked = False
                Me.Label3.Text = crisel
            Else
                Me.Label3.Text = crisel
            End If
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds msg.log in the application folder. Any old file is deleted first, and a failed
    ''' delete, such as when none exists, is ignored. The timestamp, the log path and each errlst
    ''' entry are then written with Write, so they run together with no line breaks.
    ''' </summary>
    Private Sub add_to_log()

        Dim msg, fil As String
        Dim timenow As Date
        timenow = Now
        Dim startup_path As String = AppDomain.CurrentDomain.BaseDirectory

        Try
            Kill(startup_path & "msg.log")
        Catch ex As Exception

        End Try

        fil = startup_path & "msg.log"

        Dim logwriter As System.IO.StreamWriter = System.IO.File.CreateText(fil)
        msg = timenow.ToString
        logwriter.Write(msg)
        msg = fil
        logwriter.Write(msg)


        For Each msg In errlst
            logwriter.Write(msg)

        Next
        logwriter.Close()


    End Sub

    Private Sub Button17_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button17.Click
        Form7.ShowDialog()
    End Sub

    Private Sub Label4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Label4.Click

    End Sub

    Private Sub Button15_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button15.Click
        Dim k As Integer



        Dim FileName As String
        ' IDs of Excel processes already running are recorded so that only an instance started by
        ' this export is killed at the end.
        Dim excelbefore As Integer() = Process.GetProcessesByName("EXCEL").Select(Function(p) p.Id).ToArray()
        SaveFileDialog1.InitialDirectory = AppDomain.CurrentDomain.BaseDirectory
        SaveFileDialog1.ShowDialog()

        Form4.StartPosition = FormStartPosition.CenterScreen

        Form4.Show()
        Form4.Refresh()
        Dim eXL As Object
        Dim eWB As Object
        Dim eWS As Object
        Try


            'create a new file 
            eXL = CreateObject("Excel.Application")
            'generally invisible at this stage
            eXL.Visible = False
            'create a new workbook
            eWB = eXL.Workbooks.Add
            'set excel sheet reference
            eWS = eXL.activesheet

            ' Row 1 holds a single space in each of the 16 columns. The loader uses HDR=Yes, which
            ' takes this row as column names and keeps it out of the data.
            eWS.Cells(1, 1).value = " "

            eWS.Cells(1, 2).value = " "
            eWS.Cells(1, 3).value = " "
            eWS.Cells(1, 4).value = " "
            eWS.Cells(1, 5).value = " "
            eWS.Cells(1, 6).value = " "

            eWS.Cells(1, 7).value = " "

            eWS.Cells(1, 8).value = " "

            eWS.Cells(1, 9).value = " "
            eWS.Cells(1, 10).value = " "
            eWS.Cells(1, 11).value = " "
            eWS.Cells(1, 12).value = " "
            eWS.Cells(1, 13).value = " "

            eWS.Cells(1, 14).value = " "
            eWS.Cells(1, 15).value = " "

            eWS.Cells(1, 16).value = " "


            Dim rownum As Integer

            ' Grid row r goes to worksheet row r + 2, columns 1 to 16. For 3 grid rows the data
            ' fills worksheet rows 2 to 4 and k ends at 3.
            For rownum = 0 To DataGridView1.Rows.Count - 1
                k = rownum + 1

                For i = 0 To 15
                    eWS.Cells(k + 1, i + 1).value = DataGridView1.Item(i, rownum).Value

                Next i
            Next rownum

            ' k + 2 is the row just below the last data row: row 5 for 3 grid rows, or row 2 for
            ' an empty grid. It takes column 11's header text, and the loader reads its last row
            ' back as that header.
            k = k + 2

            eWS.Cells(k, 1).value = Me.DataGridView1.Columns(11).HeaderText

            FileName = SaveFileDialog1.FileName
            ' Any existing file is deleted before SaveAs; a failed delete is ignored.
            Try
                Kill(FileName)
            Catch ex As Exception
            End Try
            eWB.SaveAs(Filename:=FileName)



            eWB.close
            eWB = Nothing


            ReleaseComObject(eWS)
            ReleaseComObject(eWB)
            eXL.Quit
            eXL = Nothing


            ReleaseComObject(eXL)
            Dim myProcess As Process
            ' Kills every Excel process whose ID is not in excelbefore, ending the instance this
            ' export started even if Quit left it running.
            For Each myProcess In Process.GetProcessesByName("EXCEL")
                If Not excelbefore.Contains(myProcess.Id) Then myProcess.Kill()
            Next
        Catch ex As Exception

        End Try


        ' Form4 is hidden and disposed whether or not the export succeeded.
        Form4.Hide()
        Form4.Dispose()
        Form4 = Nothing
    End Sub


    Private Sub Button18_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button18.Click

        OpenFileDialog1.InitialDirectory = AppDomain.CurrentDomain.BaseDirectory
        ' Cancel leaves the grid untouched. Otherwise the grid, TextBox1, TextBox4 and the
        ' progress bar are reset before reading.
        If OpenFileDialog1.ShowDialog() = DialogResult.Cancel Then Exit Sub
        Dim fileName As String
        fileName = OpenFileDialog1.FileName
        Me.DataGridView1.Rows.Clear()
        TextBox1.Text = ""


        TextBox4.Text = ""
        Me.ProgressBar1.Value = 0
        Try

            ' With HDR=Yes the blank first row written by the export becomes the column names, so
            ' dataset row 0 is the first saved grid row.
            Dim excelconn As New System.Data.OleDb.OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & fileName & ";Extended Properties=""Excel 12.0;HDR=Yes;IMEX=2""")

            Dim dadapt As New System.Data.OleDb.OleDbDataAdapter("select * from [Sheet1$]", excelconn)
            dadapt.TableMappings.Add("Table", "TestTable")

            Dim dset As New DataSet()
            dadapt.Fill(dset)
            Dim rcount As Integer = dset.Tables(0).Rows.Count

            Dim rw, it, k As Integer
            rw = 0
            it = 0


            ' The loop runs one step past the data, and grid row rw is filled from dataset row rw
            ' - 1. At rw = 0, k is -1, so every read throws and is swallowed, leaving an empty row
            ' that is removed later. Example: an export of 3 rows gives rcount 4. rw 1 to 3 fill
            ' from dataset rows 0 to 2, and rw 4 takes the header text from dataset row 3.
            For rw = 0 To rcount Step 1
                k = rw - 1
                If rw = rcount Then
                    Me.DataGridView1.Columns(11).HeaderText = dset.Tables(0).Rows(k)(0).ToString
                Else
                    Me.DataGridView1.Rows.Add()
                    For it = 0 To 15 Step 1
                        Try
                            ' Columns 4 and 6 hold check values. Only the text "True" sets a cell
                            ' to True; anything else leaves the new cell's default.
                            If Not (it = 4) And Not (it = 6) Then
                                Try
                                    Me.DataGridView1.Rows(rw).Cells(it).Value = dset.Tables(0).Rows(k)(it).ToString

                                    ' Row headers are numbered before the empty first row is
                                    ' removed, so loaded rows show 1, 2, 3 and so on.
                                    Me.DataGridView1.Rows(rw).HeaderCell.Value = rw.ToString
                                Catch ex As Exception

                                End Try
                            Else

                                If dset.Tables(0).Rows(k)(it).ToString = "True" Then
                                    Me.DataGridView1.Rows(rw).Cells(it).Value = True

                                End If

                            End If
                        Catch ex As Exception

                        End Try
                    Next it

                End If


            Next rw
            ' Drops the empty row created at rw = 0, so the loaded rows start at index 0.
            Me.DataGridView1.Rows.RemoveAt(0)


        Catch ex As Exception
            MsgBox("Error opening")
        End Try
    End Sub


    Private Sub Button19_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button19.Click


        Dim textit As String
        Dim rw As Integer
        ' With no row selected there is no workbook to show.
        If Me.DataGridView1.CurrentRow Is Nothing Then Exit Sub
        rw = Me.DataGridView1.CurrentRow.Index


        Dim objApp As Object
        objApp = CreateObject("Excel.Application")
        ' With alerts off, opening the workbook does not stop on Excel prompts.
        objApp.Application.DisplayAlerts = False
        objApp.Visible = False


        Try
            Dim objBook As Object
            ' Column 0 of the selected row must hold a workbook path, which is opened read-only.
            objBook = objApp.Workbooks.Open(Me.DataGridView1(0, rw).Value, ReadOnly:=True)
            Dim objSheet As Object
            objSheet = objApp.activesheet
            ' Each built-in property becomes a "Name : value" line. If reading a property's value
            ' throws, including when the value is Nothing, the line shows a single space instead.
            For Each docproperty In objBook.BuiltInDocumentProperties
                Dim proptext As String = " "
                Try


                    proptext = docproperty.value.ToString

                Catch ex As Exception

                End Try
                textit = textit & docproperty.Name & " : " & proptext & vbCrLf
            Next
            MsgBox(textit)


            objBook.close
            objBook = Nothing

            ReleaseComObject(objSheet)
            ReleaseComObject(objBook)
            objApp.Quit
            objApp = Nothing


            ReleaseComObject(objApp)

        Catch
            ' Any failure while opening or reading shows this one message.
            MsgBox("Error opening")
        End Try


    End Sub

    ''' <summary>
    ''' Runs the same steps as Button16_Click, in a different order. MouseDown fires before Click,
    ''' so the flag and the buttons change as soon as the button is pressed.
    ''' </summary>
    Private Sub Button16_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Button16.MouseDown
        Form8.StartPosition = FormStartPosition.CenterScreen
        Form8.Show()
        Form8.Refresh()
        stopsearch = True
        Me.Button16.Enabled = False
        Me.Button8.Enabled = True
        Me.DataGridView1.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.None
        For i As Integer = 0 To 15
            Me.DataGridView1.Columns(i).DefaultCellStyle.Font = New System.Drawing.Font(DefaultFont, FontStyle.Regular)
        Next i
        Me.DataGridView1.Enabled = True
        Me.DataGridView1.Refresh()

    End Sub

End Class

Imports System
Imports System.Runtime.InteropServices

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Friend WithEvents FolderBrowserDialog1 As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents TextBox2 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents Button16 As System.Windows.Forms.Button
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Panel1 As System.Windows.Forms.Panel

    ''' <summary>
    ''' Checks for a license tied to drive C:'s serial, using a hidden Excel instance, and then ends
    ''' any Excel processes it started. It then either offers to reload the last result list or,
    ''' when auto_path is set, fills in the path and criteria and starts the search at once.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim excel_time As Long
        ' Excel process IDs are recorded before any Excel is started here, so the clean-up loop
        ' below kills only instances this method created.
        Dim excelbefore As Integer() = Process.GetProcessesByName("EXCEL").Select(Function(p) p.Id).ToArray()

        ' Any non-empty auto_path counts as an automatic run, which skips the prompts; an empty or
        ' Nothing value takes the interactive path.
        If auto_path > "" Then
        Else
            Try
                Dim oExcel2 As Object
                ' With no running Excel, GetObject throws and the empty Catch ends this block;
                ' only a running instance gets the warning and is told to quit.
                oExcel2 = GetObject(, "Excel.Application")
                If Err.Number = 0 Then
                    MsgBox("Excel is currently active, Save and close any unsaved workbooks before pressing OK")
                    oExcel2.Quit()
                    oExcel2 = Nothing
                    ReleaseComObject(oExcel2)
                End If
                Err.Clear()
                oExcel2.Quit()
                oExcel2 = Nothing
                ReleaseComObject(oExcel2)
            Catch ex As Exception

            End Try
        End If
        Button16.Enabled = False
        ' These are the same proportions as Form1_Resize, so an 800 x 500 form gives a 760 x 300
        ' panel.
        Panel1.Width = 0.95 * Me.Width
        Panel1.Height = 0.6 * Me.Height
        ' Columns are sized to their contents here and fixed again further down; the grid needs at
        ' least 16 columns.
        DataGridView1.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCells
        With DataGridView1
            For i = 0 To 15
                .Columns(i).DefaultCellStyle.Font = New Font(DataGridView1.DefaultFont, FontStyle.Regular)
            Next
        End With
        DataGridView1.Enabled = True


        Dim ccvariant As Object
        Dim fso As Object
        Dim sn As String
        Dim jankylong As Long

        fso = CreateObject("Scripting.FileSystemObject")
        ' Get the drive object. 
        Dim fpath As String = "C:\"

        ' Pass path in to robustly resolve any relative references
        ccvariant = fso.GetDrive(fso.GetDriveName(fso.GetAbsolutePathName(fpath)))
        ' This volume serial of C: is the machine key that the license file is checked against,
        ' and it is shown in TextBox2.
        sn = ccvariant.SerialNumber.ToString

        ' The string converts to Long, and a value below 1 has its sign flipped, so "-4321"
        ' becomes "4321" and 0 stays 0.
        jankylong = sn
        If jankylong < 1 Then
            jankylong = jankylong * -1
            sn = jankylong.ToString
        End If
        TextBox2.Text = sn
        Label2.Text = "Trial Mode"

        Dim oExcel As Object
        oExcel = CreateObject("Excel.Application")
        oExcel.Visible = False

        Dim bPath As String
        bPath = System.AppDomain.CurrentDomain.BaseDirectory
        Dim licensefile As String
        licensefile = bPath & "rip.lic"
        Dim oBook As Object
        Dim oSheet As Object
        Dim stringjanky As String

        Try

            ' Any failure here, such as a missing rip.lic, jumps to the Catch that writes a new
            ' license file.
            oBook = oExcel.Workbooks.Open(licensefile, ReadOnly:=True, Password:="small1c0n")
            oSheet = oExcel.ActiveSheet
            oSheet = oBook.ActiveSheet
            stringjanky = oSheet.cells(2, 1).Value
            oBook.Close(SaveChanges:=False)

            Try
                ' The stored text is doubled and divided by 222222, and "/" yields a Double that
                ' is rounded back into the Long. For example, 1111110 gives 2222220, then 10,
                ' which matches a serial of "10". Text that is not a number leaves excel_time at
                ' 0.
                excel_time = stringjanky
                excel_time = excel_time * 2
                excel_time = excel_time / 222222
            Catch ex As Exception
            End Try


            ' The comparison is made as text, so only an exact match with the serial leaves trial
            ' mode.
            If excel_time.ToString = sn Then
                trialmode = False
                Label2.Text = ""
            Else
                Label2.Text = "Trial Mode"
            End If

        Catch ex As Exception
            Try
                oBook = oExcel.Workbooks.Add
                oSheet = oExcel.ActiveSheet
                oSheet = oBook.ActiveSheet

                fso = CreateObject("Scripting.FileSystemObject")
                ' Get the drive object. 
                fpath = "C:\"
                ' Pass path in to robustly resolve any relative references
                ccvariant = fso.GetDrive(fso.GetDriveName(fso.GetAbsolutePathName(fpath)))
                sn = ccvariant.SerialNumber.ToString
                Dim julian As String
                Dim strtest As String
                Dim jankylong2 As Long
                Dim jankylong3 As Long
                Dim rightnow As Date
                Dim stringjanky2 As String
                rightnow = Now
                ' The year is followed by the three-digit day of the year, so day 33 gives the
                ' four year digits followed by 033.
                julian = CLng(Format(Year(rightnow), "0000") & Format(DateDiff("d", CDate("01/01/" & Format(Year(rightnow), "0000")), rightnow) + 1, "000"))
                jankylong3 = sn
                jankylong3 = jankylong3 * 222222
                jankylong2 = julian
                jankylong2 = jankylong2 * 222222
                ' Both numbers are multiplied by 222222 and joined, with the date part first and
                ' the serial part second.
                strtest = jankylong2.ToString & jankylong3.ToString
                Dim generator As Random = New Random()
                Dim charme As String
                Dim charmed As String
                Dim z As Integer = strtest.Length
                z = z - 1
                ' Each digit is followed by one random capital letter, since 26 times NextDouble
                ' plus 65 spans the codes of A to Z; "12" could become "1K2B".
                For i = 0 To z
                    charme = strtest.Chars(i)
                    charmed = Chr(Int((26 * generator.NextDouble()) + 65))
                    stringjanky2 = stringjanky2 & charme & charmed
                Next
                oSheet.cells(1, 1) = stringjanky2
                oBook.SaveAs(Filename:=licensefile, Password:="small1c0n")
                oBook.close()
                oBook = Nothing
                ReleaseComObject(oSheet)
                ReleaseComObject(oBook)
            Catch ex2 As Exception
                ' Trial mode is set here only when writing the new file fails.
                trialmode = True
                Label2.Text = "Trial Mode"
            End Try


        End Try


        ' Collecting twice with finalizers in between lets the runtime drop its COM wrappers
        ' before Excel is told to quit.
        GC.Collect()
        GC.WaitForPendingFinalizers()
        GC.Collect()
        GC.WaitForPendingFinalizers()

        ReleaseComObject(oSheet)
        ReleaseComObject(oBook)

        oExcel.Quit()
        oExcel = Nothing
        GC.Collect()
        GC.WaitForPendingFinalizers()
        GC.Collect()
        GC.WaitForPendingFinalizers()
        ReleaseComObject(oExcel)

        Dim procs() As Process = Process.GetProcessesByName("EXCEL")
        Dim procces As Process
        ' Only processes missing from the startup snapshot are killed, so any Excel the user
        ' already had open survives.
        For Each procces In procs
            If Not excelbefore.Contains(procces.Id) Then procces.Kill()
        Next

        If auto_path > "" Then
        Else

            Dim bsPath As String
            bsPath = System.AppDomain.CurrentDomain.BaseDirectory
            Dim lastfile As String
            lastfile = bsPath & "last.list"
            Dim exists As Boolean
            exists = False
            Try
                Dim listlength As Long
                listlength = -1
                ' FileLen throws for a missing file, so exists stays False and the question is not
                ' asked.
                listlength = FileLen(lastfile)
                If listlength > -1 Then
                    exists = True
                Else
                    exists = False
                End If
            Catch ex As Exception

            End Try

            Dim msresult As Integer
            ' Without a saved list, the answer defaults to No.
            If exists = True Then msresult = MsgBox("Load last results?", MsgBoxStyle.YesNo, "xls42") Else msresult = MsgBoxResult.No
            If msresult = MsgBoxResult.Yes Then
                Form9.StartPosition = FormStartPosition.CenterScreen
                ' Form9 stays up while loadlastresults fills the grid, and it is disposed at the
                ' end of this method.
                Form9.Show()
                Form9.Refresh()
                Call loadlastresults()
            End If
        End If

        DataGridView1.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        With DataGridView1
            For i = 0 To 15
                .Columns(i).DefaultCellStyle.Font = New Font(DataGridView1.DefaultFont, FontStyle.Regular)
            Next
        End With
        DataGridView1.Enabled = True

        ' In an automatic run, the folder comes from auto_path instead of the folder dialog.
        If auto_path > "" Then TextBox1.Text = auto_path

        If auto_criteria > "" Then
            ' loadcriteria reads the .cri file named by auto_criteria from the program folder into
            ' the criteria variables.
            Call loadcriteria()
            Label3.Text = auto_criteria
        End If


        If auto_path > "" Then
            ' Showing the form first makes it visible while Button8_Click runs the search from
            ' inside Load.
            Me.Show()
            Call Button8_Click(Nothing, Nothing)
        End If

        Form9.Hide()
        Form9.Dispose()
        ' Clearing the default instance means a later reference to Form9 creates a new form rather
        ' than using the disposed one.
        Form9 = Nothing

    End Sub
    ''' <summary>
    ''' Adds each file matching "*.xls?" in strDirectory and all its subfolders to arrayfiles, depth
    ''' first. The pattern takes .xls and four-letter extensions that begin with xls, such as .xlsx
    ''' and .xlsm.
    ''' </summary>
    Private Sub RecursiveSearch(ByRef strDirectory As String, _
    ByRef arrayfiles As System.Collections.ArrayList)

        Dim diParsed As New System.IO.DirectoryInfo(strDirectory)
        Dim aryFi() As System.IO.FileInfo
        Dim diSubDirs() As System.IO.DirectoryInfo
        Dim aryDir As System.IO.DirectoryInfo

        Try
            ' *.* would retrieve all the files in the directory...
            aryFi = diParsed.GetFiles("*.xls?")
        Catch ex As UnauthorizedAccessException

            ' A folder that cannot be listed is skipped together with its whole subtree.
            Exit Sub
        End Try

        arrayfiles.AddRange(aryFi)
        Try
            diSubDirs = diParsed.GetDirectories()
        Catch ex As UnauthorizedAccessException
            ' This folder's files are already added even when its subfolders cannot be listed.
            Exit Sub
        End Try


        ' now let's get the subdirectories...
        For Each aryDir In diSubDirs
            ' A failure in one subfolder is ignored, so the search goes on with the rest.
            Try
                RecursiveSearch(aryDir.FullName, arrayfiles)
            Catch ex As Exception

            End Try

        Next
    End Sub

    Private Sub Button13_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button13.Click
        FolderBrowserDialog1.ShowDialog()
        ' A cancelled dialog leaves SelectedPath unchanged, so TextBox1 gets the previous choice
        ' or an empty string.
        TextBox1.Text = FolderBrowserDialog1.SelectedPath
    End Sub

End Class

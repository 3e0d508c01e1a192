Imports System.IO
Imports System.IO.Compression
Imports OfficeOpenXml

''' <summary>Makes the workbooks and folders that the tests scan.</summary>
Friend Module Books
    Friend Function NewFolder() As String
        Dim folder = Path.Combine(Path.GetTempPath(), "xls42-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>A workbook whose sheets Sheet1, Sheet2, ... hold the given rows (by default one cell, "x"); with no author it has no Last Author.</summary>
    Friend Sub Make(file As String, Optional author As String = "Tester", Optional password As String = Nothing,
                    Optional macros As Boolean = False, Optional formula As String = Nothing, Optional sheets As Object()(,) = Nothing)
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        Using package As New ExcelPackage()
            For Each rows In If(sheets, {New Object(,) {{"x"}}})
                Dim sheet = package.Workbook.Worksheets.Add("Sheet" & (package.Workbook.Worksheets.Count + 1))
                sheet.Cells(1, 1).LoadFromArrays(Enumerable.Range(0, rows.GetLength(0)).Select(
                    Function(r) Enumerable.Range(0, rows.GetLength(1)).Select(Function(c) rows(r, c)).ToArray()))
            Next
            If formula IsNot Nothing Then package.Workbook.Worksheets(1).Cells("C1").Formula = formula
            If author IsNot Nothing Then package.Workbook.Properties.LastModifiedBy = author
            package.Workbook.Properties.Created = Date.Now.AddDays(-10).AddHours(-20)
            If macros Then package.Workbook.CreateVBAProject()
            package.SaveAs(New FileInfo(file), password)
        End Using
    End Sub

    ''' <summary>Starts a process named EXCEL, as the user's own Excel is to the program.</summary>
    Friend Function UserExcel() As Process
        Dim program = Path.Combine(NewFolder(), "EXCEL")
        System.IO.File.Copy("/bin/sleep", program)
        Return Process.Start(program, "600")
    End Function

    ''' <summary>Writes the workbook's file again with these parts (name, XML, name, XML ...) added.</summary>
    Friend Sub AddParts(file As String, ParamArray nameAndXml() As String)
        Dim original = System.IO.File.ReadAllBytes(file)
        Using source As New ZipArchive(New MemoryStream(original)), target As New ZipArchive(System.IO.File.Create(file), ZipArchiveMode.Create)
            For Each entry In source.Entries
                Using reader = entry.Open(), writer = target.CreateEntry(entry.FullName).Open()
                    reader.CopyTo(writer)
                End Using
            Next
            For i = 0 To nameAndXml.Length - 1 Step 2
                Using writer As New StreamWriter(target.CreateEntry(nameAndXml(i)).Open())
                    writer.Write(nameAndXml(i + 1))
                End Using
            Next
        End Using
    End Sub
End Module

' Stand-in for Microsoft Excel's automation objects (Microsoft.Office.Interop.Excel). Excel is a host
' program and is not rebuilt here: this holds only the members that xls42 calls, and hands the work
' on the files to EPPlus. Excel's window is this stand-in's standard output: while Visible is True,
' each open workbook is written there, its full name and then its active sheet's used cells as
' tab-separated rows.
Imports System.IO
Imports System.IO.Compression
Imports System.Runtime.InteropServices
Imports System.Xml.Linq
Imports OfficeOpenXml

Namespace Global.Microsoft.Office.Interop.Excel

    ''' <summary>Excel itself, as the early-bound callers see it.</summary>
    Public Interface Application
        ReadOnly Property Workbooks As Workbooks
        ReadOnly Property Application As Application
        ReadOnly Property Version As String
        Property Visible As Boolean
        ReadOnly Property ActiveWorkbook As Workbook
        ReadOnly Property ActiveSheet As Object
        Sub Quit()
    End Interface

    <ProgId("Excel.Application")>
    Public Class ApplicationClass
        Implements Application
        Private shown As Boolean

        Public Sub New()
            Workbooks = New Workbooks(Me)
        End Sub

        Public ReadOnly Property Workbooks As Workbooks Implements Application.Workbooks
        ''' <summary>
        ''' DisplayAlerts and EnableEvents are only stored here and nothing reads them, so unlike
        ''' Excel they change no prompt or event.
        ''' </summary>
        Public Property DisplayAlerts As Boolean = True
        Public Property EnableEvents As Boolean = True

        Public ReadOnly Property Application As Application Implements Application.Application
            Get
                Return Me
            End Get
        End Property

        ''' <summary>The version of Excel that this stand-in stands for.</summary>
        Public ReadOnly Property Version As String Implements Application.Version
            Get
                ' This always returns "16.0", whatever is installed, whereas Excel reports its own
                ' version number.
                Return "16.0"
            End Get
        End Property

        Public Property Visible As Boolean Implements Application.Visible
            Get
                Return shown
            End Get
            Set(value As Boolean)
                shown = value
                If value Then Workbooks.books.ForEach(Sub(book) book.Show())
            End Set
        End Property

        Public ReadOnly Property ActiveWorkbook As Workbook Implements Application.ActiveWorkbook
            Get
                ' With no workbook open, Last throws InvalidOperationException here, where Excel
                ' gives Nothing, and the active workbook is the last one opened or added rather
                ' than the last one activated.
                Return Workbooks.books.Last()
            End Get
        End Property

        Public ReadOnly Property ActiveSheet As Object Implements Application.ActiveSheet
            Get
                Return ActiveWorkbook.ActiveSheet
            End Get
        End Property

        Public Sub Quit() Implements Application.Quit
            ' Every workbook is closed without saving or asking, even with DisplayAlerts True,
            ' whereas Excel prompts about unsaved changes.
            For Each book In Workbooks.books.ToArray()
                book.Close()
            Next
        End Sub
    End Class

    Public Class Workbooks
        Private ReadOnly app As Application
        Friend ReadOnly books As New List(Of Workbook)
        Private added As Integer

        Friend Sub New(app As Application)
            Me.app = app
        End Sub

        Public Function Add() As Workbook
            Dim package As New ExcelPackage()
            package.Workbook.Worksheets.Add("Sheet1")
            added += 1
            Return Opened(New Workbook(app, package, "Book" & added))
        End Function

        Public Function Open(Filename As String, Optional [ReadOnly] As Boolean = False, Optional Password As String = Nothing) As Workbook
            Dim file As New FileInfo(LocalPath(Filename))
            If Not file.Exists Then Throw New COMException("'" & Filename & "' could not be found.")
            Dim head(7) As Byte
            Using stream = file.OpenRead()
                stream.Read(head, 0, 8)
            End Using
            ' Only an encrypted workbook, an OLE compound file, uses the password.
            If BitConverter.ToUInt64(head, 0) <> &HE11AB1A1E011CFD0UL Then Return Opened(New Workbook(app, New ExcelPackage(file), file.FullName))
            Try
                Return Opened(New Workbook(app, New ExcelPackage(file, If(Password, "")), file.FullName))
            Catch ex As Security.SecurityException
                Throw New COMException("The password you supplied is not correct. Verify that the CAPS LOCK key is off and be sure to use the correct capitalization.")
            End Try
        End Function

        Private Function Opened(book As Workbook) As Workbook
            books.Add(book)
            If app.Visible Then book.Show()
            Return book
        End Function
    End Class

    Public Class Workbook
        Private ReadOnly app As Application
        Friend ReadOnly package As ExcelPackage
        Friend fullName As String
        Friend active As ExcelWorksheet

        Friend Sub New(app As Application, package As ExcelPackage, fullName As String)
            Me.app = app
            Me.package = package
            Me.fullName = fullName
            Dim sheets = package.Workbook.Worksheets
            active = sheets(Math.Min(package.Workbook.View.ActiveTab + 1, sheets.Count))
        End Sub

        Public ReadOnly Property Worksheets As Sheets
            Get
                Return New Sheets(Me)
            End Get
        End Property

        Public ReadOnly Property Sheets As Sheets
            Get
                Return New Sheets(Me)
            End Get
        End Property

        Public ReadOnly Property ActiveSheet As Object
            Get
                Return New Worksheet(active)
            End Get
        End Property

        ''' <summary>The files that the workbook links to; no array when it has none.</summary>
        Public ReadOnly Property LinkSources As Object
            Get
                ' Links come from the file as last saved, so changes made since it was opened are
                ' not seen, unlike in Excel; Excel's link-type argument is not taken.
                Dim links = (From part In Parts("xl/externalLinks/_rels/")
                             From relation In part.Root.Elements()
                             Select relation.Attribute("Target").Value).ToArray()
                Return If(links.Length = 0, Nothing, links)
            End Get
        End Property

        Public ReadOnly Property Connections As List(Of String)
            Get
                ' Excel gives a collection of connection objects; here there are only their names,
                ' again from the file as last saved.
                Return (From part In Parts("xl/connections.xml")
                        From connection In part.Root.Elements()
                        Select connection.Attribute("name").Value).ToList()
            End Get
        End Property

        Public ReadOnly Property HasVBProject As Boolean
            Get
                Return package.Workbook.VbaProject IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property BuiltinDocumentProperties As DocumentProperties
            Get
                Return New DocumentProperties(package.Workbook.Properties)
            End Get
        End Property

        Public Sub Save()
            package.Workbook.View.ActiveTab = active.Index - 1
            package.Save()
        End Sub

        Public Sub SaveAs(Filename As String, Optional Password As String = Nothing)
            package.Workbook.View.ActiveTab = active.Index - 1
            fullName = LocalPath(Filename)
            package.SaveAs(New FileInfo(fullName), Password)
        End Sub

        ''' <summary>
        ''' Leaving out SaveChanges discards changes here, whereas Excel asks the user when there
        ''' are unsaved changes and alerts are on.
        ''' </summary>
        Public Sub Close(Optional SaveChanges As Boolean = False)
            If SaveChanges Then Save()
            package.Dispose()
            app.Workbooks.books.Remove(Me)
        End Sub

        ''' <summary>The parts of the workbook's file as last saved whose names start with prefix, as XML.</summary>
        Private Iterator Function Parts(prefix As String) As IEnumerable(Of XDocument)
            If Not File.Exists(fullName) Then Return
            Using zip As New ZipArchive(New MemoryStream(File.ReadAllBytes(fullName)))
                For Each entry In zip.Entries.Where(Function(item) item.FullName.StartsWith(prefix) AndAlso item.Name <> "")
                    Using reader = entry.Open()
                        Yield XDocument.Load(reader)
                    End Using
                Next
            End Using
        End Function

        ''' <summary>Writes what Excel's window would show: the full name, then the active sheet's used cells.</summary>
        Friend Sub Show()
            Console.WriteLine(fullName)
            Dim used = active.Dimension
            If used IsNot Nothing Then
                For row = used.Start.Row To used.End.Row
                    Console.WriteLine(String.Join(vbTab, From col In Enumerable.Range(used.Start.Column, used.Columns)
                                                         Select active.Cells(row, col).Value))
                Next
            End If
            Console.Out.Flush()
        End Sub
    End Class

    Public Class Sheets
        Implements IEnumerable
        Private ReadOnly book As Workbook

        Friend Sub New(book As Workbook)
            Me.book = book
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return book.package.Workbook.Worksheets.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Integer) As Object
            Get
                Return New Worksheet(book.package.Workbook.Worksheets(Index))
            End Get
        End Property

        ''' <summary>Adds a new sheet, named as Excel names it, and makes it the active one.</summary>
        Public Function Add() As Object
            Dim sheets = book.package.Workbook.Worksheets
            Dim number = sheets.Count + 1
            While sheets("Sheet" & number) IsNot Nothing
                number += 1
            End While
            ' EPPlus puts the sheet after all the others, whereas Excel's Add with no Before or
            ' After puts it in front of the active sheet.
            book.active = sheets.Add("Sheet" & number)
            Return New Worksheet(book.active)
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return (From sheet In book.package.Workbook.Worksheets Select New Worksheet(sheet)).GetEnumerator()
        End Function
    End Class

    Public Class Worksheet
        Friend ReadOnly sheet As ExcelWorksheet

        Friend Sub New(sheet As ExcelWorksheet)
            Me.sheet = sheet
        End Sub

        Public Property Name As String
            Get
                Return sheet.Name
            End Get
            Set(value As String)
                sheet.Name = value
            End Set
        End Property

        Public ReadOnly Property Cells As Range
            Get
                Return New Range(sheet, New ExcelAddressBase(1, 1, ExcelPackage.MaxRows, ExcelPackage.MaxColumns).Address)
            End Get
        End Property

        Public ReadOnly Property Range(Cell1 As String) As Range
            Get
                Return New Range(sheet, Cell1)
            End Get
        End Property

        Public ReadOnly Property Columns(Index As Integer) As Range
            Get
                Return New Range(sheet, New ExcelAddressBase(1, Index, ExcelPackage.MaxRows, Index).Address)
            End Get
        End Property

        Public ReadOnly Property Hyperlinks As Hyperlinks
            Get
                Return New Hyperlinks()
            End Get
        End Property

        Public Sub SetBackgroundPicture(Filename As String)
            sheet.BackgroundImage.SetFromFile(New FileInfo(LocalPath(Filename)))
        End Sub
    End Class

    ''' <summary>Cells of one sheet, as an EPPlus address (cells apart are joined by commas).</summary>
    Public Class Range
        Friend ReadOnly sheet As ExcelWorksheet
        Friend ReadOnly address As String

        Friend Sub New(sheet As ExcelWorksheet, address As String)
            Me.sheet = sheet
            Me.address = address
        End Sub

        Default Public Property Item(RowIndex As Integer, ColumnIndex As Integer) As Object
            Get
                Dim start = New ExcelAddressBase(address).Start
                Return New Range(sheet, ExcelCellBase.GetAddress(start.Row + RowIndex - 1, start.Column + ColumnIndex - 1))
            End Get
            Set(value As Object)
                Item(RowIndex, ColumnIndex).Value = value
            End Set
        End Property

        Public Property Value As Object
            Get
                Return sheet.Cells(address).Value
            End Get
            Set(value As Object)
                sheet.Cells(address).Value = value
            End Set
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return address.Split(","c).Select(Function(part) New ExcelAddressBase(part)).Sum(Function(part) part.Rows * part.Columns)
            End Get
        End Property

        ''' <summary>The cells of the range of one kind; only -4123 (xlCellTypeFormulas) is called.</summary>
        Public Function SpecialCells(Type As Integer) As Range
            ' Type is ignored, so any value gives the cells that hold formulas.
            Dim found = (From cell In sheet.Cells(address) Where cell.Formula <> "" Select cell.Address).ToArray()
            If found.Length = 0 Then Throw New COMException("No cells were found.")
            Return New Range(sheet, String.Join(",", found))
        End Function

        Public Sub AutoFit()
            sheet.Cells(address).AutoFitColumns()
        End Sub
    End Class

    Public Class Hyperlinks
        ''' <summary>
        ''' Excel's Add returns the new Hyperlink and also accepts a Shape as the anchor; here
        ''' nothing is returned and the anchor must be a Range.
        ''' </summary>
        Public Sub Add(Anchor As Object, Address As String)
            Dim cell As Range = Anchor
            cell.sheet.Cells(cell.address).Hyperlink = New Uri(Address, UriKind.RelativeOrAbsolute)
        End Sub
    End Class

    ''' <summary>The built-in document properties, by Excel's names (any case).</summary>
    Public Class DocumentProperties
        Implements IEnumerable
        Private ReadOnly properties As New List(Of DocumentProperty)

        Friend Sub New(source As OfficeProperties)
            Dim add = Sub(name As String, value As Func(Of Object)) properties.Add(New DocumentProperty(name, value))
            ' Only these fifteen of Excel's built-in properties exist here; Excel has others as
            ' well, such as "Revision Number", which will not be found.
            add("Title", Function() source.Title)
            add("Subject", Function() source.Subject)
            add("Author", Function() source.Author)
            add("Keywords", Function() source.Keywords)
            add("Comments", Function() source.Comments)
            add("Last Author", Function() source.LastModifiedBy)
            add("Application Name", Function() source.Application)
            add("Last Print Date", Function() If(source.LastPrinted = "", Nothing, source.LastPrinted))
            add("Creation Date", Function() If(source.Created = Date.MinValue, Nothing, CObj(source.Created.ToLocalTime())))
            add("Last Save Time", Function() If(source.Modified = Date.MinValue, Nothing, CObj(source.Modified.ToLocalTime())))
            add("Category", Function() source.Category)
            add("Manager", Function() source.Manager)
            add("Company", Function() source.Company)
            add("Hyperlink Base", Function() source.HyperlinkBase)
            add("Content Status", Function() source.Status)
        End Sub

        Public ReadOnly Property Item(Index As String) As DocumentProperty
            Get
                Return properties.First(Function(p) String.Equals(p.Name, Index, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return properties.GetEnumerator()
        End Function
    End Class

    Public Class DocumentProperty
        Private ReadOnly stored As Func(Of Object)

        Friend Sub New(name As String, value As Func(Of Object))
            Me.Name = name
            stored = value
        End Sub

        Public ReadOnly Property Name As String

        ''' <summary>Fails for a property that has no value (an unset date), as Excel's does; unset text reads as "".</summary>
        Public ReadOnly Property Value As Object
            Get
                Dim current = stored()
                If current Is Nothing Then Throw New COMException("Automation error")
                Return current
            End Get
        End Property
    End Class

End Namespace

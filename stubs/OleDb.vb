' Stand-in for the OLE DB Excel providers (Microsoft.ACE.OLEDB.12.0, Microsoft.Jet.OLEDB.4.0), Windows
' DLLs: only the members that xls42 calls. It reads the named sheet of the connection's Data Source
' through EPPlus, the first row as the column names (HDR=Yes).
Imports System.IO
Imports System.Text.RegularExpressions
Imports OfficeOpenXml

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Friend ReadOnly DataSource As String

        Public Sub New(connectionString As String)
            Dim builder As New Global.System.Data.Common.DbConnectionStringBuilder()
            builder.ConnectionString = connectionString
            DataSource = builder("Data Source").ToString()
        End Sub

        Public Sub Close()
        End Sub
    End Class

    Public Class OleDbDataAdapter
        Private ReadOnly sheetName As String
        Private ReadOnly connection As OleDbConnection

        Public Sub New(selectCommandText As String, selectConnection As OleDbConnection)
            sheetName = Regex.Match(selectCommandText, "\[(.*)\$\]").Groups(1).Value
            connection = selectConnection
        End Sub

        Public ReadOnly Property TableMappings As New Global.System.Data.Common.DataTableMappingCollection

        ''' <summary>Adds the sheet's used range as a table; a blank column name becomes F1, F2, ... by position.</summary>
        Public Function Fill(dataSet As DataSet) As Integer
            Dim file As New FileInfo(LocalPath(connection.DataSource))
            If Not file.Exists Then Throw New FileNotFoundException("Could not find file '" & file.FullName & "'.")
            Dim name = If(TableMappings.Contains("Table"), TableMappings("Table").DataSetTable, "Table")
            Using package As New ExcelPackage(file)
                Dim sheet = package.Workbook.Worksheets(sheetName)
                If sheet Is Nothing Then Throw New InvalidOperationException("'" & sheetName & "$' is not a valid name.")
                Dim table = dataSet.Tables.Add(name)
                Dim used = sheet.Dimension
                If used Is Nothing Then Return 0
                For col = used.Start.Column To used.End.Column
                    Dim header = sheet.Cells(used.Start.Row, col).Text
                    table.Columns.Add(If(header.Trim() = "", "F" & (col - used.Start.Column + 1), header), GetType(Object))
                Next
                For row = used.Start.Row + 1 To used.End.Row
                    table.Rows.Add((From col In Enumerable.Range(used.Start.Column, used.Columns)
                                    Select If(sheet.Cells(row, col).Value, DBNull.Value)).ToArray())
                Next
                Return table.Rows.Count
            End Using
        End Function
    End Class

End Namespace

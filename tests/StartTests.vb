Imports System.IO
Imports OfficeOpenXml

Public Class StartTests
    <Fact>
    Public Sub StartShowsSerialTrialModeAndMakesProtectedLicenceFile()
        ' Deleting the licence file first makes the start run as a fresh trial and create it
        ' again.
        File.Delete(ProgramFolder & "rip.lic")
        WithForm1(Sub(form)
                      ' CLng throws unless the serial box holds a number, and the number must be
                      ' nonzero.
                      Assert.NotEqual(0L, CLng(form.TextBox2.Text))
                      Assert.Equal("Trial Mode", form.Label2.Text)
                  End Sub)
        Dim licence As New FileInfo(ProgramFolder & "rip.lic")
        ' The workbook must fail to open without the password.
        Assert.ThrowsAny(Of Exception)(Function() New ExcelPackage(licence).Workbook)
        Using package As New ExcelPackage(licence, "small1c0n")
            Assert.NotEqual("", package.Workbook.Worksheets(1).Cells(1, 1).Text)
        End Using
    End Sub
End Class

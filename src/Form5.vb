''' <summary>
''' Wait window while the files are listed.
''' </summary>
Public Class Form5
    Inherits WaitForm

    Public Sub New()
        MyBase.New("Finding files, please wait...")
    End Sub
End Class

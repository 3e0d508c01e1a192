''' <summary>
''' Wait window while the last results are loaded.
''' </summary>
Public Class Form9
    Inherits WaitForm

    Public Sub New()
        MyBase.New("Loading the last results, please wait...")
    End Sub
End Class

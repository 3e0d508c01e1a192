''' <summary>
''' Wait window while the list is saved.
''' </summary>
Public Class Form4
    Inherits WaitForm

    Public Sub New()
        MyBase.New("Saving the list, please wait...")
    End Sub
End Class

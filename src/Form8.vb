''' <summary>
''' Wait window when the search is stopped.
''' </summary>
Public Class Form8
    Inherits WaitForm

    Public Sub New()
        MyBase.New("Stopping the search...")
    End Sub
End Class

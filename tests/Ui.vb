Imports System.IO
Imports System.Reflection
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs a test through the real Form1 as StartupModule shows it, on a thread of its own (so with its
''' own default form instances), and answers the message boxes as a user would.
''' </summary>
Friend Module Ui
    ''' <summary>
    ''' The program folder, ending with a separator as it does when the program runs: the test runner's
    ''' application domain leaves it off, and the program appends its file names to it.
    ''' </summary>
    Friend ReadOnly ProgramFolder As String = ProgramBase()

    Private Function ProgramBase() As String
        Dim setup = GetType(AppDomain).GetProperty("SetupInformationNoCopy", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(AppDomain.CurrentDomain)
        CType(setup, AppDomainSetup).ApplicationBase = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c) & "/"
        Return AppDomain.CurrentDomain.BaseDirectory
    End Function

    ''' <summary>The texts of the message boxes that were answered, in order.</summary>
    Friend Messages As New List(Of String)

    ''' <summary>The button that answers the dialogs of the next run: "OK", "Yes", "Save" ...</summary>
    Friend Answer As String = "OK"

    ''' <summary>
    ''' Runs body against a freshly loaded Form1 (last.list removed first unless keepLastList) and
    ''' closes the form afterwards unless body did.
    ''' </summary>
    Friend Sub WithForm1(body As Action(Of Form1), Optional keepLastList As Boolean = False)
        If Not keepLastList Then File.Delete(ProgramFolder & "last.list")
        OnUiThread(Sub()
                       Dim form = Global.xls42.My.MyProject.Forms.Form1
                       form.Show()
                       Application.DoEvents()
                       body(form)
                       If Not form.IsDisposed Then form.Close()
                   End Sub)
    End Sub

    ''' <summary>Runs body on a new thread, answering every message box with Answer meanwhile.</summary>
    Friend Sub OnUiThread(body As Action)
        Messages.Clear()
        Dim failure As Exception = Nothing
        Dim thread As New Thread(Sub()
                                     Using timer As New System.Windows.Forms.Timer With {.Interval = 50}
                                         AddHandler timer.Tick, AddressOf AnswerMessageBoxes
                                         timer.Start()
                                         Try
                                             body()
                                         Catch ex As Exception
                                             failure = ex
                                         End Try
                                     End Using
                                 End Sub)
        thread.SetApartmentState(ApartmentState.STA)
        thread.Start()
        thread.Join()
        Answer = "OK"
        OnDialog = Nothing
        If failure IsNot Nothing Then Throw New Exception(failure.Message, failure)
    End Sub

    ''' <summary>Called in the next run with each dialog (not a message box) before it is answered.</summary>
    Friend OnDialog As Action(Of Form)

    ''' <summary>Keeps the text of each modal dialog and presses its Answer, OK or Close button.</summary>
    Private Sub AnswerMessageBoxes(sender As Object, e As EventArgs)
        For Each dialog In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Modal).ToArray()
            Dim text = dialog.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
            If text Is Nothing Then
                Messages.Add(dialog.Text)
                If OnDialog IsNot Nothing Then OnDialog(dialog)
            Else
                Messages.Add(CStr(text.GetValue(dialog)))
            End If
            Dim buttons = Descendants(dialog).OfType(Of Button)()
            Dim press = buttons.FirstOrDefault(Function(b) b.Text.Replace("&", "") = Answer)
            If press Is Nothing Then press = buttons.FirstOrDefault(Function(b) b.Text = "OK" OrElse b.Text = "Close")
            If press Is Nothing Then dialog.Close() Else press.PerformClick()
        Next
    End Sub

    Friend Function Descendants(parent As Control) As IEnumerable(Of Control)
        Return parent.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(Descendants(c)))
    End Function
End Module

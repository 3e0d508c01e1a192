''' <summary>
''' Copies two or three command-line arguments into the shared auto_path, auto_criteria and
''' auto_save fields, then shows Form1 modally.
''' </summary>
Module StartupModule
    <STAThread()>
    Function Main(ByVal CmdArgs() As String) As Integer
        ' UBound gives the last index, so a single argument is ignored; with two arguments,
        ' auto_criteria is left unset.
        If UBound(CmdArgs) > 0 Then
            If UBound(CmdArgs) = 1 Then
                auto_path = CmdArgs(0)
                auto_save = CmdArgs(1)
            End If
            If UBound(CmdArgs) = 2 Then
                auto_path = CmdArgs(0)
                auto_criteria = CmdArgs(1)
                auto_save = CmdArgs(2)
            End If
        End If
        My.Forms.Form1.ShowDialog()
    End Function

End Module

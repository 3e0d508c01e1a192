Imports System.IO.Path

Module Module1
    Public incri1, incri2, incri3, incri4, incri5 As String
    Public excri1, excri2, excri3, excri4, excri5 As String
    Public crisel As String
    Public trialmode As Boolean = True
    Public stopsearch As Boolean = False
    Public errlst As New ArrayList
    ''' <summary>
    ''' Set only from command-line arguments in Main. Otherwise Nothing.
    ''' </summary>
    Public auto_path, auto_criteria, auto_save As String

    ''' <summary>
    ''' Releases a COM object; anything else, Nothing included, is passed over without an error.
    ''' </summary>
    Public Sub ReleaseComObject(ByVal o As Object)
        If o IsNot Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(o) Then
            System.Runtime.InteropServices.Marshal.ReleaseComObject(o)
        End If
    End Sub
End Module

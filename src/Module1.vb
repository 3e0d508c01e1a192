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
End Module

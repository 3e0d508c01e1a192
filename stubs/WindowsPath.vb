' Part of the stand-ins in stubs/: a Windows path given to one (c:\temp\xc\test3.xls) names this
' machine's path with the drive letter dropped and backslashes turned into slashes (/temp/xc/test3.xls).
Namespace Global

    Friend Module WindowsPath
        Friend Function LocalPath(path As String) As String
            If path Like "[A-Za-z]:*" Then path = path.Substring(2)
            Return IO.Path.GetFullPath(path.Replace("\"c, "/"c))
        End Function
    End Module

End Namespace

' Stand-in for the Windows Script Runtime's Scripting.FileSystemObject, a Windows COM component: only
' the members that xls42 calls. A drive's serial number is the file system's own id of its folder.
Imports Mono.Unix.Native

Namespace Global.Scripting

    Public Class FileSystemObject
        Public Function GetAbsolutePathName(Path As String) As String
            Return LocalPath(Path)
        End Function

        Public Function GetDriveName(Path As String) As String
            Return IO.Path.GetPathRoot(Path)
        End Function

        Public Function GetDrive(DriveSpec As String) As Drive
            Return New Drive(DriveSpec)
        End Function
    End Class

    Public Class Drive
        Private ReadOnly root As String

        Friend Sub New(root As String)
            Me.root = root
        End Sub

        ''' <summary>The file system id (statvfs f_fsid) folded to 32 bits.</summary>
        Public ReadOnly Property SerialNumber As Integer
            Get
                Dim info As Statvfs
                If Syscall.statvfs(root, info) <> 0 Then Throw New IO.DriveNotFoundException(root)
                Return BitConverter.ToInt32(BitConverter.GetBytes(info.f_fsid Xor (info.f_fsid >> 32)), 0)
            End Get
        End Property
    End Class

End Namespace

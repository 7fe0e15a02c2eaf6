Imports System.IO

''' <summary>
''' Opens, tests and deletes local files. With AllowWin32 on Windows, a path of 260 characters or
''' more takes the \\?\ long-path prefix; otherwise paths are used as they are.
''' </summary>
Friend Class FileSystemCaller

    Private InternalAllowWin32 As Boolean

    Public Sub New(AllowWin32 As Boolean)
        InternalAllowWin32 = AllowWin32
    End Sub

    Public Function FileOpenRead(Path As String) As FileStream
        Return File.OpenRead(GetPath(Path))
    End Function

    Public Function FileOpen(Path As String, Mode As FileMode, Access As FileAccess, Share As FileShare) As FileStream
        Return File.Open(GetPath(Path), Mode, Access, Share)
    End Function

    Public Function FileExists(Path As String) As Boolean
        Return File.Exists(GetPath(Path))
    End Function

    Public Sub FileDelete(Path As String)
        File.Delete(GetPath(Path))
    End Sub

    Private Function GetPath(Path As String) As String
        If InternalAllowWin32 AndAlso OperatingSystem.IsWindows() AndAlso Path.Length >= 260 Then
            Return "\\?\" & Path
        End If
        Return Path
    End Function

End Class

Imports System.Drawing
Imports System.Runtime.InteropServices

Friend Module FileIcon

    ''' <summary>
    ''' Layout mirrors the shell's file-info record; both strings are marshalled inline as fixed
    ''' buffers of 260 and 80 characters, so Marshal.SizeOf gives the full size the shell expects.
    ''' </summary>
    Private Structure SHFILEINFO
        Public hIcon As IntPtr
        Public iIcon As Int32
        Public dwAttributes As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)>
        Public szDisplayName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=80)>
        Public szTypeName As String
    End Structure

    ''' <summary>
    ''' Auto picks the ANSI or Unicode entry point, and ByValTStr follows the same character width.
    ''' </summary>
    Private Declare Auto Function SHGetFileInfo Lib "shell32.dll" (
                                   ByVal pszPath As String,
                                   ByVal dwFileAttributes As Int32,
                                   ByRef psfi As SHFILEINFO,
                                   ByVal cbFileInfo As Int32,
                                   ByVal uFlags As Int32) As IntPtr

    Private Declare Function DestroyIcon Lib "user32.dll" (ByVal hIcon As IntPtr) As Boolean

    Private Const SHGFI_ICON As Integer = &H100
    Private Const SHGFI_SMALLICON As Integer = &H1
    Private Const SHGFI_LARGEICON As Integer = &H0
    Private Const SHGFI_USEFILEATTRIBUTES = &H10

    <Security.SecurityCritical>
    Public Function GetFileIconPrivate(ByVal FileName As String,
                                       ByVal SmallIcon As Boolean) As Bitmap
        Dim ret As IntPtr
        Dim bm As Bitmap
        Dim SHFI As SHFILEINFO = New SHFILEINFO()

        ' Fills both strings to their fixed lengths before marshalling.
        SHFI.szDisplayName = New String(ControlChars.NullChar, 260)
        SHFI.szTypeName = New String(ControlChars.NullChar, 80)

        Dim uFlags As Int32
        ' A wildcard name such as "*.txt" adds USEFILEATTRIBUTES, so the shell picks an icon from
        ' the name alone without opening a file: &H10 + &H100 = &H110, and a small icon makes it
        ' &H111.
        If InStr(FileName, "*") > 0 Then
            uFlags = SHGFI_USEFILEATTRIBUTES + SHGFI_ICON
        Else
            uFlags = SHGFI_ICON
        End If
        If SmallIcon Then
            uFlags = uFlags Or SHGFI_SMALLICON
        Else
            ' LARGEICON is zero, so this leaves the flags unchanged and large is the default.
            uFlags = uFlags Or SHGFI_LARGEICON
        End If

        ' Any exception is swallowed, so the caller gets Nothing.
        Try
            ret = SHGetFileInfo(FileName, _
                                0, _
                                SHFI, _
                                Marshal.SizeOf(SHFI), _
                                uFlags)
            bm = Icon.FromHandle(SHFI.hIcon).ToBitmap()
            ' ToBitmap makes a copy, so the shell's icon can be destroyed.
            DestroyIcon(SHFI.hIcon)
        Catch ex As Exception

        End Try
        Return bm
    End Function
End Module

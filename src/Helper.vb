Imports System.Drawing

''' <summary>
''' Public helpers for a program that shows a bucket's items.
''' </summary>
Public Class Helper

    ''' <summary>
    ''' The shell's icon for a file, or for a pattern such as "*.txt". It needs Windows' shell32;
    ''' elsewhere it returns Nothing.
    ''' </summary>
    Public Function GetFileIcon(FileName As String, SmallIcon As Boolean) As Bitmap
        Return GetFileIconPrivate(FileName, SmallIcon)
    End Function

End Class

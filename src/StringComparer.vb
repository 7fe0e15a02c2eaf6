''' <summary>
''' Compares two strings with the CompareInfo and CompareOptions it was made with, for a
''' SortedList.
''' </summary>
Friend Class StringComparer
    Implements IComparer

    Private InternalCompareInfo As Globalization.CompareInfo
    Private InternalCompareOptions As Globalization.CompareOptions

    Public Sub New(CompareInfo As Globalization.CompareInfo, CompareOptions As Globalization.CompareOptions)
        InternalCompareInfo = CompareInfo
        InternalCompareOptions = CompareOptions
    End Sub

    Public Function Compare(x As Object, y As Object) As Integer Implements IComparer.Compare
        Return InternalCompareInfo.Compare(CStr(x), CStr(y), InternalCompareOptions)
    End Function

End Class

' Swaps the arguments to a case-insensitive comparer, giving descending order.
Imports System.Collections

Public Class reverse
    Implements IComparer
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
        Return (New CaseInsensitiveComparer().Compare(y, x))
    End Function
End Class

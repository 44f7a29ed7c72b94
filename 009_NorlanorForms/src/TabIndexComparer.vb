''' <summary>
''' Orders elements by their tab index.
''' </summary>
Public Class TabIndexComparer
    Implements IComparer

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        Return CType(x, ITabIndexUser).TabIndex.CompareTo(CType(y, ITabIndexUser).TabIndex)
    End Function
End Class

' Orders UITabPage instances by their Control TabIndex, lowest first, for sorting. Equal indexes
' compare as 0, and each page is cast to Control before it is read.
Imports System
Imports System.Collections.Generic
Imports System.Windows.Forms

Public Class UITabPageIndexComparer
  Implements IComparer(Of UITabPage)

  Public Function Compare(ByVal x As UITabPage, ByVal y As UITabPage) As Integer Implements System.Collections.Generic.IComparer(Of UITabPage).Compare
    Dim ret As Integer
    ret = 0
    If CType(x, Control).TabIndex < CType(y, Control).TabIndex Then
      ret = -1
    ElseIf CType(x, Control).TabIndex > CType(y, Control).TabIndex Then
      ret = 1
    End If
    Return ret
  End Function
End Class

''' <summary>
''' Abstract base for printable items: subclasses must supply Bounds, while Draw and ClearGraphics
''' do nothing by default.
''' </summary>
Public MustInherit Class PrintCommandObject

    Public MustOverride ReadOnly Property Bounds() As Drawing.Rectangle

    Public Overridable Sub Draw(ByVal gx As Drawing.Graphics, ByVal zoomFactor As Single, ByVal offsetX As Integer, ByVal offsetY As Integer)
    End Sub

    Public Overridable Sub ClearGraphics()
    End Sub

End Class

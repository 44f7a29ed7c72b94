''' <summary>
''' Nine text and image placements, combining a vertical band with a horizontal position.
''' </summary>
Public Enum Alignment
    TopLeft = 0
    TopCenter = 1
    TopRight = 2

    MidLeft = 4
    MidCenter = 5
    MidRight = 6

    BottomLeft = 8
    BottomCenter = 9
    BottomRight = 10
End Enum

''' <summary>
''' Bit flags for the border sides to draw; All combines all four sides.
''' </summary>
Public Enum Border

    None = 0
    Top = 1
    Bottom = 2
    Left = 4
    Right = 8

    All = Top Or Bottom Or Left Or Right

End Enum

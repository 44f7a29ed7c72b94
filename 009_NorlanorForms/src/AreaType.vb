''' <summary>
''' Kinds of layout area a list is drawn from, or None (-1) when none applies.
''' </summary>
Public Enum AreaType

    None = -1
    Header = 0
    GroupHeader = 1
    DataRow = 2
    GroupFooter = 3
    Footer = 4
    Panel = 5

End Enum

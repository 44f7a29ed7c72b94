''' <summary>
''' Bit flags combined with Or; ShowHeader Or ShowFooter gives 33.
''' </summary>
Public Enum ListStyle

    None = 0
    ShowHeader = 1
    ShowGroupHeader = 2
    ShowGroupFooter = 4
    GroupCanCollapse = 8
    GroupStartCollapsed = 16
    ShowFooter = 32
    ScrollFooter = 64
    ''' <summary>
    ''' Shares bit 64 with ScrollFooter, so setting either one sets both.
    ''' </summary>
    ShowPagingArrows = Norlanor.Forms.ListStyle.ScrollFooter
    FooterCanFocus = 128
    LayoutVerticalData = 256
    SelectElements = 512

End Enum

''' <summary>
''' Controls raising ShowContentBubble with ShowTruncatedContentEventArgs.
''' </summary>
Public Interface IShowTruncatedContent
    Event ShowContentBubble As ShowContentBubbleEventHandler
End Interface

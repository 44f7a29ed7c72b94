''' <summary>
''' Focus contract carrying tab direction and the previous control's tab index on focus.
''' </summary>
Public Interface IExtendedFocusControl
    Property IsMovingNext() As Boolean
    Sub GotFocusEX(ByVal previousTabIndex As Integer, ByVal previousControlIsMovingNext As Boolean)
End Interface

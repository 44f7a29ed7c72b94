''' <summary>
''' A ComboBox that raises Commit with its current text whenever it loses focus, before the base
''' lost-focus handling. Enter key-up is ignored when the box is unfocused. Otherwise the box
''' refocuses itself, and while EnterMovesToNextControl is True (the default) the base OnKeyUp is
''' skipped, so KeyUp handlers never see Enter; other keys pass through.
''' </summary>
Friend Class UIEditingComboBox
       Inherits ComboBox

       Private m_EnterMovesNext As Boolean = True

       Public Delegate Sub CommitEventHandler(ByVal sender As Object, ByVal text As String)
       Public Event Commit As CommitEventHandler

       Public Property EnterMovesToNextControl() As Boolean
           Get
               Return m_EnterMovesNext
           End Get
           Set(ByVal value As Boolean)
               m_EnterMovesNext = value
           End Set
       End Property

       Protected Overrides Sub OnLostFocus(ByVal e As System.EventArgs)
           RaiseEvent Commit(Me, Me.Text)
           MyBase.OnLostFocus(e)
       End Sub

       Protected Overrides Sub OnKeyUp(ByVal e As System.Windows.Forms.KeyEventArgs)
           If (e.KeyCode = Windows.Forms.Keys.Enter) Then
               If (Not Me.Focused) Then
                   Return
               End If

               Me.Focus()

               If (m_EnterMovesNext) Then
                   Return
               End If
           End If
           MyBase.OnKeyUp(e)
       End Sub

   End Class

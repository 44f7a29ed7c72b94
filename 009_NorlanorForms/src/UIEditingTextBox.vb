Imports System.Windows.Forms
Imports System.Text.RegularExpressions
Imports System.Text

' UIEditingTextBox serves as the editing text box for Field elements, which are not edited 
' by using a subform. So it provides similar functionality to DataTextBox (validation, etc.)
Friend Class UIEditingTextBox
    Inherits TextBox
    Implements IThemeUser

#Region " Properties "

    'Determine if characters are allowed or ignored when the user types them
    Protected m_mask As EditMask
    Private m_isDirty As Boolean
    ''' <summary>
    ''' This list is indexed by CInt(m_mask), so the order of the entries must follow the
    ''' EditMask values. Only seven entries exist; Dates, Times and DateTimes have none and are
    ''' not validated.
    ''' </summary>
    Private m_masks As List(Of Regex)

    Private m_KillKeyboardInput As Boolean
    Private m_EnterMovesNext As Boolean
    Private m_forceCommitOnEnterKey As Boolean
    Private m_AutoCommitOnTextChanged As Boolean
    Private m_GotKeyPressEvent As Boolean
    Private m_TextOnKeyDown As String
    Private m_SelectionStartOnKeyDown As Integer
    Private m_SelectionLengthOnKeyDown As Integer
    Private m_DoNotSetDirty As Boolean


    Public Property AutoCommitOnTextChanged() As Boolean
        Get
            Return m_AutoCommitOnTextChanged
        End Get
        Set(ByVal value As Boolean)
            m_AutoCommitOnTextChanged = value
        End Set
    End Property

    Public Property EnterMovesToNextControl() As Boolean
        Get
            Return m_EnterMovesNext
        End Get
        Set(ByVal value As Boolean)
            m_EnterMovesNext = value
        End Set
    End Property

    Protected Friend Property KillKeyboardInput() As Boolean
        Get
            Return m_KillKeyboardInput
        End Get
        Set(ByVal value As Boolean)
            m_KillKeyboardInput = value
        End Set
    End Property

    Public Property Mask() As EditMask
        Get
            Return m_mask
        End Get
        Set(ByVal Value As EditMask)
            m_mask = Value
        End Set
    End Property

    Public Property IsDirty() As Boolean
        Get
            Return m_isDirty
        End Get
        Set(ByVal Value As Boolean)
            m_isDirty = Value
        End Set
    End Property

    Public Property ForceCommitOnEnterKey() As Boolean
        Get
            Return m_forceCommitOnEnterKey
        End Get
        Set(ByVal value As Boolean)
            m_forceCommitOnEnterKey = value
        End Set
    End Property

    Public Overrides Property Text() As String
        Get
            Return MyBase.Text
        End Get
        Set(ByVal value As String)

            ' This stops a programmatic assignment from marking the box dirty. OnTextChanged
            ' clears the flag again, and so does the next key press.
            m_DoNotSetDirty = True
            MyBase.Text = value

        End Set
    End Property

#End Region

#Region " Events "

    Public Event HideSIP As HideSipEventHandler
    Public Event ShowSIP As ShowSipEventHandler

    Public Event Commit(ByVal sender As Object, ByVal text As String)

#End Region

#Region " Construction "

    Public Sub New()

        MyBase.BorderStyle = BorderStyle.None


        ' By default, Enter moves on to the next control.
        Me.m_EnterMovesNext = True

        'Default masks

        ' first entry is no mask:
        m_masks = New List(Of Regex)(7)
        ' Index 0 matches any text, so EditMask.None never rejects input.
        m_masks.Add(New Regex("(^.*$)"))  ' No Mask, allow anything (no validation)

        'Only positive integers
        m_masks.Add(New Regex("^[0-9]*$"))

        'Positive integers and 2 decimal values max (no mask for currency, its formated on commit)
        m_masks.Add(New Regex("^[0-9]*\.?[0-9]{0,2}$"))

        'Only Positive Decimal values (doesn't require a leading '0')
        m_masks.Add(New Regex("(^\d*\.?\d*$)|(^\d*$)|(^\.?\d*$)"))

        'Integer (Positve and Negative)
        m_masks.Add(New Regex("^[+-]?\d*$"))

        'Integer and Decimal values to 2 decimal places.
        m_masks.Add(New Regex("^[+-]?[0-9]*\.?[0-9]{0,2}$"))
        'Decimal (Positive and Negative)(doesn't require a leading '0')
        m_masks.Add(New Regex("(^[+-]?\d*\.?\d*$)|(^[+-]?\d*$)|(^[+-]?\.?\d*$)"))

        Me.m_mask = EditMask.None

        ' non-navigable with KeyEvents, only by user tapping
        MyBase.TabStop = False

    End Sub

#End Region

#Region " Methods "
    Public Sub ApplyTheme() Implements IThemeUser.ApplyTheme

        ' do nothing for now

    End Sub

    Protected Overrides Sub OnGotFocus(ByVal e As System.EventArgs)

        MyBase.OnGotFocus(e)
        Me.OnShowSIP()

    End Sub

    Protected Overrides Sub OnLostFocus(ByVal e As System.EventArgs)

        ' A commit happens on focus loss only if the text is dirty. The dirty flag is cleared
        ' first, so if OnCommit rejects the text, the next focus loss will not retry.
        If Not Me.m_isDirty Then
        Else
            m_isDirty = False
            Me.OnCommit()
        End If

        ' HideSIP is raised on every focus loss, dirty or not.
        RaiseEvent HideSIP(Me)

        MyBase.OnLostFocus(e)

    End Sub

    ''' <summary>
    ''' A read-only box asks for no input panel. Every mask other than none, date, time and
    ''' date-time gets the numeric panel.
    ''' </summary>
    Private Sub OnShowSIP()

        If Not Me.ReadOnly Then

            Dim args As New ShowSipEventArgs

            Select Case m_mask
                Case EditMask.None
                    args.SipType = SipType.ShowStandard

                Case EditMask.Dates
                    args.SipType = SipType.ShowDate

                Case EditMask.Times
                    args.SipType = SipType.ShowTime

                Case EditMask.DateTimes
                    args.SipType = SipType.ShowDateTime

                Case Else
                    args.SipType = SipType.ShowNumeric

            End Select

            RaiseEvent ShowSIP(Me, args)

        End If

    End Sub

    ''' <summary>
    ''' For numeric masks, the text must pass IsNumeric and then the mask pattern. If either
    ''' check fails, Commit is simply not raised. Example: "-5" under PositiveInteger passes
    ''' IsNumeric but fails the pattern.
    ''' </summary>
    Protected Overridable Sub OnCommit()

        Dim handled As Boolean = True

        Select Case m_mask

            Case EditMask.PositiveInteger, _
            EditMask.PositiveCurrency, _
            EditMask.PositiveDecimal, _
            EditMask.SignedInteger, _
            EditMask.SignedCurrency, _
            EditMask.SignedDecimal

                ' Empty text skips both checks, so clearing the field always commits an empty
                ' string.
                If String.IsNullOrEmpty(Me.Text) = False AndAlso _
                    IsNumeric(Me.Text) = False Then
                    ' Here return false, because a forbidden character is entered.
                    handled = False
                End If


                If handled And Not String.IsNullOrEmpty(Me.Text) Then
                    Dim match As Match

                    'By input ensure that the masked characters are not going into the value.
                    match = m_masks(CInt(m_mask)).Match(Me.Text)
                    If Not match.Success Then
                        handled = False
                    End If
                End If

        End Select

        If handled = False Then
            Return
        End If

        RaiseEvent Commit(Me, Me.Text)

    End Sub

    ''' <summary>
    ''' A user change marks the box dirty. With AutoCommitOnTextChanged, every change commits at
    ''' once and the box stays clean.
    ''' </summary>
    Protected Overrides Sub OnTextChanged(ByVal e As System.EventArgs)

        MyBase.OnTextChanged(e)

        If m_DoNotSetDirty = False Then
            m_isDirty = True
            If m_AutoCommitOnTextChanged = True Then
                m_isDirty = False
                OnCommit()
            End If
        End If
        m_DoNotSetDirty = False

        Return

    End Sub

    Protected Overrides Sub OnKeyPress(ByVal e As System.Windows.Forms.KeyPressEventArgs)

        m_GotKeyPressEvent = True

        If m_KillKeyboardInput Then
            e.Handled = True
        Else

            Dim keyCode As Integer = Asc(e.KeyChar)

            ' Return is always swallowed, so it never reaches the text.
            If keyCode <> Keys.Return Then

                Dim skipValidation As Boolean

                Select Case keyCode

                    Case Keys.Left, Keys.Right, Keys.Up, Keys.Down

                        'These codes are printable characters here, so they follow the mask
                        skipValidation = m_mask = EditMask.None

                    Case Else
                        ' ignore characters less than a space character
                        skipValidation = keyCode < 32 OrElse m_mask = EditMask.None

                End Select

                If Not skipValidation AndAlso CInt(m_mask) < m_masks.Count Then

                    Dim match As Match

                    'By input ensure that the masked characters are not going into the value.
                    Dim curTextMask As Regex = m_masks(CInt(m_mask))
                    ' Get the text with the user entery in place
                    Dim newText As New StringBuilder(Me.Text)
                    ' Remove selection
                    If Me.SelectionLength > 0 Then
                        ' This builds the text as it would be after the key is accepted.
                        ' Example: with text "123", selection start 1 and length 1, typing "."
                        ' gives "1.3".
                        newText = newText.Remove(Me.SelectionStart, Me.SelectionLength)
                    End If
                    ' Add character to the string
                    newText = newText.Insert(Me.SelectionStart, CStr(e.KeyChar))
                    ' Check to see if text will match
                    match = curTextMask.Match(newText.ToString())
                    'New text does not match, eat it
                    e.Handled = Not match.Success

                End If

            Else

                ' eating the return character
                e.Handled = True

            End If

        End If

        ' This clears any pending programmatic suppression, so this keystroke's change will
        ' mark the box dirty.
        m_DoNotSetDirty = False

        MyBase.OnKeyPress(e)

    End Sub

    Protected Overrides Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs)

        ' The selection is recorded here so that OnKeyUp can tell whether an arrow key moved
        ' the caret.
        m_SelectionLengthOnKeyDown = Me.SelectionLength
        m_SelectionStartOnKeyDown = Me.SelectionStart

        If m_KillKeyboardInput Then
            e.Handled = True
        End If

        'NOTE: The KeyPress Event is not raised for nonprintable characters; you must use the KeyUp or KeyDown event to handle nonprintable characters such as the function keys, END, HOME, the arrow keys, and DELete.

        MyBase.OnKeyDown(e)

    End Sub

    Protected Overrides Sub OnKeyUp(ByVal e As System.Windows.Forms.KeyEventArgs)

        Dim ignoreNavKey As Boolean

        ' KeyUp listeners receive an arrow key only when it changed neither the caret nor the
        ' selection. An example is Left with the caret already at 0.
        ignoreNavKey = (Me.m_SelectionLengthOnKeyDown <> Me.SelectionLength) OrElse m_SelectionStartOnKeyDown <> SelectionStart

        Dim callBaseMethod As Boolean = False

        Select Case e.KeyCode

            Case Keys.Down, Keys.Up, Keys.Left, Keys.Right
                If Not ignoreNavKey Then
                    callBaseMethod = True
                End If

            Case Else
                callBaseMethod = True

        End Select

        If callBaseMethod Then
            MyBase.OnKeyUp(e)
        End If

        Return

    End Sub

#End Region


End Class

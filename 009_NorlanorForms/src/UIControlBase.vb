' Base control for the runtime UI. It stores theme keys for font and colors and a culture key for
' its text, and looks each key up through ThemeManager.CurrentTheme or CultureManager as soon as
' the key is set. ApplyTheme and ApplyCulture look up the stored keys again, so callers can
' refresh a control after a theme or culture switch. ApplyConfig copies a cUIControlBase config's
' name, tab order, bounds and theme keys onto the control. It also holds a state name, a
' validation flag, sound file names and a hook for subclasses to release graphics buffers.
Imports Microsoft.WindowsCE.Forms

Public Class UIControlBase
    Inherits Control
    Implements IThemeUser
    Implements ICultureUser

    ''' <summary>
    ''' Sound file names kept here so derived controls share one name per sound.
    ''' </summary>
    Public Const AUDIO_CLICK As String = "norlanor_click.wav"
    Public Const AUDIO_SLIDE As String = "norlanor_slide.wav"
    Public Const AUDIO_SCROLL As String = "norlanor_scroll.wav"
    Public Const AUDIO_POP As String = "norlanor_pop.wav"

#Region " Member Vars "

    Private _textRK, _backcolorSK, _forecolorSK, _fontSK As String
    Private m_State As String
    Private m_StateCausesValidation As Boolean

#End Region

    Public Property FontSK() As String
        Get
            Return (_fontSK)
        End Get
        Set(ByVal Value As String)
            _fontSK = Value
            ' A non-empty key takes effect at once. An empty key is still stored but leaves the
            ' current Font alone, and ApplyTheme skips it the same way. The two color keys below
            ' follow the same rule.
            If (_fontSK.Length > 0) Then Me.Font = ThemeManager.CurrentTheme.GetFont(_fontSK)
        End Set
    End Property

    Public Property ForeColorSK() As String
        Get
            Return (_forecolorSK)
        End Get
        Set(ByVal Value As String)
            _forecolorSK = Value
            If (_forecolorSK.Length > 0) Then Me.ForeColor = ThemeManager.CurrentTheme.GetColor(_forecolorSK)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the theme key for the control's background 
    ''' color.
    ''' </summary>
    Public Property BackColorSK() As String
        Get
            Return (_backcolorSK)
        End Get
        Set(ByVal Value As String)
            _backcolorSK = Value
            If (_backcolorSK.Length > 0) Then Me.BackColor = ThemeManager.CurrentTheme.GetColor(_backcolorSK)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the culture resource key for the control's 
    ''' text.
    ''' </summary>
    Public Property TextRK() As String
        Get
            Return (_textRK)
        End Get
        Set(ByVal Value As String)
            _textRK = Value
            ' The text is resolved from the culture at the moment the key is set. Later culture
            ' changes reach the control only through ApplyCulture.
            If (_textRK.Length > 0) Then Me.Text = CultureManager.GetString(_textRK)
        End Set
    End Property

    Public Property State() As String
        Get
            Return m_State
        End Get
        Set(ByVal Value As String)
            m_State = Value
        End Set
    End Property

    Public Property StateCausesValidation() As Boolean
        Get
            Return m_StateCausesValidation
        End Get
        Set(ByVal value As Boolean)
            m_StateCausesValidation = value
        End Set
    End Property

    Public Sub New()
        Me.TabStop = True
        _textRK = String.Empty
        _backcolorSK = String.Empty
        _forecolorSK = String.Empty
        ' The font key starts as "small", so a control with no FontSK still gets that theme font
        ' on ApplyTheme. The color and text keys start empty, which leaves the inherited color and
        ' text values in place.
        _fontSK = "small"
    End Sub

    Protected Overrides Sub Finalize()
        Try
            Me.Dispose(False)
        Catch eX As Exception
            Throw New Exception( _
                "Error in eControlBase.Finalize - See Inner Exception for details.", _
                eX)
        Finally
            MyBase.Finalize()
        End Try
    End Sub

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
        Catch eX As Exception
            If disposing Then
                Throw New Exception( _
                    "Error in eControlBase.Dispose - See Inner Exception for details.", _
                    eX)
            Else
                Throw eX
            End If
        Finally
            MyBase.Dispose(disposing)
            If disposing Then GC.SuppressFinalize(Me)
        End Try
    End Sub

    ''' <summary>
    ''' Left empty, so the default background fill does not happen. Any area the paint code does not
    ''' draw is not cleared.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal pevent As System.Windows.Forms.PaintEventArgs)
        ' Nop - we don't repaint background.
    End Sub

    ''' <summary>
    ''' Overridable, so derived controls can refresh extra theme items. Each non-empty key is looked
    ''' up again in the current theme, and empty keys are skipped.
    ''' </summary>
    Public Overridable Sub ApplyTheme() Implements IThemeUser.ApplyTheme
        If (_backcolorSK.Length > 0) Then Me.BackColor = ThemeManager.CurrentTheme.GetColor(_backcolorSK)
        If (_forecolorSK.Length > 0) Then Me.ForeColor = ThemeManager.CurrentTheme.GetColor(_forecolorSK)
        If (_fontSK.Length > 0) Then Me.Font = ThemeManager.CurrentTheme.GetFont(_fontSK)
    End Sub

    ''' <summary>
    ''' An empty TextRK leaves Text as it was set directly, so controls with fixed text are not
    ''' blanked when the culture changes.
    ''' </summary>
    Public Overridable Sub ApplyCulture() Implements ICultureUser.ApplyCulture
        If (_textRK.Length > 0) Then Me.Text = CultureManager.GetString(_textRK)
    End Sub

    ''' <summary>
    ''' Takes the rectangle ByRef so the caller's variable is replaced with the result of
    ''' NorlanorDraw.ScaleRectangle in a single call.
    ''' </summary>
    Protected Shared Sub ScaleRectangle(ByRef r As Rectangle)
        r = NorlanorDraw.ScaleRectangle(r)
    End Sub

    ''' <summary>
    ''' The empty default lets controls without cached buffers accept the call. Protected Friend
    ''' lets code in this assembly ask any control to release its buffers.
    ''' </summary>
    Protected Friend Overridable Sub DisposeGraphicsBuffers()
        ' Nop .. override if needed
    End Sub


    ''' <summary>
    ''' Keys go through the property setters, so they are resolved against the current theme right
    ''' away. Only non-empty keys are passed on, because each setter reads Length, and an attribute
    ''' missing from the XML arrives as Nothing. This also keeps the "small" font default.
    ''' </summary>
    Friend Sub ApplyConfig(ByVal config As Config.cUIControlBase)
        With Me
            .Name = config.Name
            .TabIndex = config.NavIndex
            ' Example: Left 10, Top 20, Width 100 and Height 30 give a control that spans x 10 to
            ' 110 and y 20 to 50.
            .Bounds = New Rectangle(config.Left, config.Top, config.Width, config.Height)
            If Not String.IsNullOrEmpty(config.BackColorSK) Then .BackColorSK = config.BackColorSK
            If Not String.IsNullOrEmpty(config.ForeColorSK) Then .ForeColorSK = config.ForeColorSK
            If Not String.IsNullOrEmpty(config.FontSK) Then .FontSK = config.FontSK
        End With
    End Sub

End Class

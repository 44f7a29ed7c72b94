''' <summary>
''' A tab page panel whose caption and colours can come from culture and theme keys. Setting a key
''' resolves it at once, and ApplyCulture and ApplyTheme resolve the stored keys again when they are
''' called. Text and ForeColor are overridden to read and write private fields, so the caption and
''' its colour stay separate from the base panel's values. ApplyConfig copies only non-empty keys
''' from configuration and leaves the constructor defaults in place otherwise.
''' </summary>
Public Class UITabPage
    Inherits Panel
    Implements ICultureUser, IThemeUser

    Private _textRK As String
    Private _backcolorSK As String
    Private _forecolorSK As String
    Private _imageSK As String
    Private _tabVisible As Boolean
    Private _tabRect As Rectangle

    'these track the values for text and fore color so we don't
    'screw things up by hiding the base members in the text and forecolor properties.
    Dim _text As String
    Dim _foreColor As Color

#Region " Overridden Properties for changing base behavior "

    Public Overrides Property Text() As String
        Get
            Return _text
        End Get
        Set(ByVal value As String)
            _text = value
        End Set
    End Property
    Public Property TextRK() As String
        Get
            Return _textRK
        End Get
        Set(ByVal value As String)
            _textRK = value
            ' An empty key leaves the current caption as it is instead of clearing it;
            ' ApplyCulture repeats the same lookup.
            If _textRK.Length > 0 Then
                _text = CultureManager.GetString(_textRK)
            End If
        End Set
    End Property

    Public Overrides Property ForeColor() As System.Drawing.Color
        Get
            Return _foreColor
        End Get
        Set(ByVal value As System.Drawing.Color)
            _foreColor = value
        End Set
    End Property
    Public Property ForeColorSK() As String
        Get
            Return _forecolorSK
        End Get
        Set(ByVal value As String)
            _forecolorSK = value
            If _forecolorSK.Length > 0 Then
                ' The colour is resolved when the key is set, and an empty key leaves the current
                ' colour unchanged.
                _foreColor = ThemeManager.CurrentTheme.GetColor(_forecolorSK)
            End If
        End Set
    End Property

    Public Property BackColorSK() As String
        Get
            Return _backcolorSK
        End Get
        Set(ByVal value As String)
            _backcolorSK = value
            If _backcolorSK.Length > 0 Then
                ' The back colour goes to the base panel, unlike the caption colour, which stays
                ' in _foreColor.
                Me.BackColor = ThemeManager.CurrentTheme.GetColor(_backcolorSK)
            End If
        End Set
    End Property

    Public Property IconSK() As String
        Get
            Return _imageSK
        End Get
        Set(ByVal value As String)
            _imageSK = value
        End Set
    End Property

    ''' <summary>
    ''' TabVisible and TabRect are only stored here, and nothing in this class reads them.
    ''' </summary>
    Friend Property TabVisible() As Boolean
        Get
            Return _tabVisible
        End Get
        Set(ByVal value As Boolean)
            _tabVisible = value
        End Set
    End Property

    Friend Property TabRect() As Rectangle
        Get
            Return _tabRect
        End Get
        Set(ByVal value As Rectangle)
            _tabRect = value
        End Set
    End Property

#End Region

    Public Sub New()
        MyBase.New()
        Me.Name = ""
        _textRK = ""
        ' The default colour keys are stored but not resolved until ApplyTheme or a setter runs,
        ' so _foreColor starts as an empty Color.
        _backcolorSK = "screen.body.back"
        _forecolorSK = "screen.body.text"
        _imageSK = ""
        _tabVisible = True
        _tabRect = New Rectangle(0, 0, 0, 0)
        _text = ""
    End Sub

    Friend Sub ApplyConfig(ByVal value As Config.cUITabPage)
        With Me
            .Name = value.Name
            ' NavIndex becomes the tab order. Empty keys in the configuration keep the defaults
            ' set in New.
            .TabIndex = value.NavIndex
            If String.IsNullOrEmpty(value.TextRK) = False Then .TextRK = value.TextRK
            If String.IsNullOrEmpty(value.BackColorSK) = False Then .BackColorSK = value.BackColorSK
            If String.IsNullOrEmpty(value.ForeColorSK) = False Then .ForeColorSK = value.ForeColorSK
            If String.IsNullOrEmpty(value.IconSK) = False Then .IconSK = value.IconSK
        End With
    End Sub

    Public Sub ApplyCulture() Implements ICultureUser.ApplyCulture
        ' Only a non-empty key is looked up again, so a caption set directly through Text survives
        ' when no key is set.
        If _textRK.Length > 0 Then
            _text = CultureManager.GetString(_textRK)
        End If
    End Sub

    Public Sub ApplyTheme() Implements IThemeUser.ApplyTheme
        ' Both colours are looked up again from the current theme, skipping any empty key.
        If _forecolorSK.Length > 0 Then
            _foreColor = ThemeManager.CurrentTheme.GetColor(_forecolorSK)
        End If
        If _backcolorSK.Length > 0 Then
            BackColor = ThemeManager.CurrentTheme.GetColor(_backcolorSK)
        End If
    End Sub

End Class

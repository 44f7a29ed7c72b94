' Turns a font description (name, size, bold, italic and underline flags, saved as short XML
' attributes) into a System.Drawing.Font. The size is scaled by a factor that is measured once
' from the display DPI and shared by all instances.
Imports System.Drawing
Imports System.Xml.Serialization

Public Class ChangeFontCommand
    Private m_n As String
    Private m_s As Integer
    Private m_b As Boolean
    Private m_i As Boolean
    Private m_u As Boolean

    ''' <summary>
    ''' Zero means the factor has not been measured yet. ToFont fills it on first use, and every
    ''' later instance reuses it.
    ''' </summary>
    Private Shared DPI_ADJUST As Single

    <XmlAttribute("n")> Public Property Name() As String
        Get
            Return m_n
        End Get
        Set(ByVal Value As String)
            m_n = Value
        End Set
    End Property

    <XmlAttribute("s")> Public Property FontSize() As Integer
        Get
            Return m_s
        End Get
        Set(ByVal Value As Integer)
            m_s = Value
        End Set
    End Property

    <XmlAttribute("b")> Public Property Bold() As Boolean
        Get
            Return m_b
        End Get
        Set(ByVal Value As Boolean)
            m_b = Value
        End Set
    End Property

    <XmlAttribute("i")> Public Property Italic() As Boolean
        Get
            Return m_i
        End Get
        Set(ByVal Value As Boolean)
            m_i = Value
        End Set
    End Property

    <XmlAttribute("u")> Public Property Underline() As Boolean
        Get
            Return m_u
        End Get
        Set(ByVal Value As Boolean)
            m_u = Value
        End Set
    End Property

    ''' <summary>
    ''' Built by plain concatenation with no separators. For example, Name "Sans", size 10, bold
    ''' only gives "Sans10TrueFalseFalse".
    ''' </summary>
    <XmlIgnore()> Public ReadOnly Property FontKey() As String
        Get
            Return Name & FontSize.ToString() & Bold.ToString() & Italic.ToString() & Underline.ToString()
        End Get
    End Property

    Public Function ToFont() As System.Drawing.Font
        ' The style starts empty and each set flag ORs in its bit, so bold plus underline gives
        ' Bold Or Underline.
        Dim style As System.Drawing.FontStyle = CType(0, System.Drawing.FontStyle)
        If Bold Then
            style = style Or System.Drawing.FontStyle.Bold
        End If
        If Italic Then
            style = style Or System.Drawing.FontStyle.Italic
        End If
        If Underline Then
            style = style Or System.Drawing.FontStyle.Underline
        End If
        Dim size As Single = CSng(Me.FontSize)
        ' Reads the horizontal DPI from the Graphics of a 1x1 bitmap, then disposes both right
        ' away. At 96 DPI the factor is 203/96 ≈ 2.115, so FontSize 10 becomes 10 × 2.115 × 0.78 ≈
        ' 16.5.
        If DPI_ADJUST = 0 Then
            Dim tmpBmp As New Bitmap(1, 1)
            Dim tmpGx As Graphics = Graphics.FromImage(tmpBmp)
            Dim dpiX As Single = tmpGx.DpiX
            tmpGx.Dispose()
            tmpBmp.Dispose()
            DPI_ADJUST = 203.0F / dpiX
        End If

        Return New System.Drawing.Font(Me.Name, size * DPI_ADJUST * 0.78F, style)
    End Function
End Class

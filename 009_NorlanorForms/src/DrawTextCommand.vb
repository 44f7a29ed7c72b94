Imports System.Drawing
Imports System.Xml.Serialization

''' <summary>
''' Draws the text T in the x, y, w, h box with alignment a, wrapped when ww is true, in the font
''' set by the F command before it (PrintReport.Initialize), scaled with the zoom.
''' </summary>
<XmlType("DT")> Public Class DrawTextCommand
    Inherits PrintCommandObject

    ''' <summary>
    ''' These hold the box and text read from the DT attributes, in unzoomed report units. m_a keeps
    ''' the alignment as a plain integer until Draw casts it. m_font is left out of serialization
    ''' and stays Nothing until it is set from outside.
    ''' </summary>
    Private m_x As Integer
    Private m_y As Integer
    Private m_w As Integer
    Private m_h As Integer
    Private m_ww As Boolean
    Private m_a As Integer
    Private m_t As String
    Private m_font As Font

    <XmlAttribute("x")> Public Property Left() As Integer
        Get
            Return m_x
        End Get
        Set(ByVal value As Integer)
            m_x = value
        End Set
    End Property

    <XmlAttribute("y")> Public Property Top() As Integer
        Get
            Return m_y
        End Get
        Set(ByVal value As Integer)
            m_y = value
        End Set
    End Property

    <XmlAttribute("w")> Public Property Width() As Integer
        Get
            Return m_w
        End Get
        Set(ByVal value As Integer)
            m_w = value
        End Set
    End Property

    <XmlAttribute("h")> Public Property Height() As Integer
        Get
            Return m_h
        End Get
        Set(ByVal value As Integer)
            m_h = value
        End Set
    End Property

    <XmlAttribute("ww")> Public Property WordWrap() As Boolean
        Get
            Return m_ww
        End Get
        Set(ByVal value As Boolean)
            m_ww = value
        End Set
    End Property

    <XmlAttribute("a")> Public Property A() As Integer
        Get
            Return m_a
        End Get
        Set(ByVal value As Integer)
            m_a = value
        End Set
    End Property

    <XmlAttribute("t")> Public Property T() As String
        Get
            Return m_t
        End Get
        Set(ByVal value As String)
            m_t = value
        End Set
    End Property

    <XmlIgnore()> Public Property Font() As Font
        Get
            Return m_font
        End Get
        Set(ByVal value As Font)
            m_font = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike the line's bounds, this adds no extra unit. A DT with w or h of 0 gives an empty
    ''' rectangle.
    ''' </summary>
    <XmlIgnore()> Public Overrides ReadOnly Property Bounds() As Rectangle
        Get
            Return New Rectangle(m_x, m_y, m_w, m_h)
        End Get
    End Property

    Public Overrides Sub Draw(ByVal gx As Graphics, ByVal zoomFactor As Single, ByVal offsetX As Integer, ByVal offsetY As Integer)
        ' Without a font nothing is drawn, and no error is raised. A DT whose font was never set
        ' therefore stays blank.
        If m_font Is Nothing Then Exit Sub
        ' Only the position gets the offset; width and height are only scaled. For example, x 10
        ' and w 380 at zoom 0.5 with offset 20 give left 25 and width 190.
        Dim box As New Rectangle(CInt(m_x * zoomFactor + offsetX), CInt(m_y * zoomFactor + offsetY), CInt(m_w * zoomFactor), CInt(m_h * zoomFactor))
        ' The font size is scaled by the same factor as the box, so 10 point at zoom 0.5 becomes 5
        ' point. A zoomFactor of 0 or below gives a size the Font constructor rejects. The zoomed
        ' font and the brush are disposed after each draw, but m_font is not.
        Using zoomed As New Font(m_font.FontFamily, m_font.Size * zoomFactor, m_font.Style), b As New SolidBrush(Color.Black)
            NorlanorDraw.DrawStringAligned(m_t, zoomed, b, CType(m_a, Alignment), box, gx, m_ww)
        End Using
    End Sub
End Class

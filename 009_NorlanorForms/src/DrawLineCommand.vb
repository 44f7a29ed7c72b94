Imports System.Drawing
Imports System.Xml.Serialization

''' <summary>
''' Draws a line from x1, y1 to x2, y2, scaled with the zoom.
''' </summary>
<XmlType("DL")> Public Class DrawLineCommand
    Inherits PrintCommandObject

    ''' <summary>
    ''' These are the endpoints in unzoomed report units, read from the x1, y1, x2, y2 attributes of
    ''' a DL element. Bounds uses them as they stand, and Draw scales them.
    ''' </summary>
    Private m_x1 As Integer
    Private m_y1 As Integer
    Private m_x2 As Integer
    Private m_y2 As Integer

    <XmlAttribute("x1")> Public Property X1() As Integer
        Get
            Return m_x1
        End Get
        Set(ByVal value As Integer)
            m_x1 = value
        End Set
    End Property

    <XmlAttribute("y1")> Public Property Y1() As Integer
        Get
            Return m_y1
        End Get
        Set(ByVal value As Integer)
            m_y1 = value
        End Set
    End Property

    <XmlAttribute("x2")> Public Property X2() As Integer
        Get
            Return m_x2
        End Get
        Set(ByVal value As Integer)
            m_x2 = value
        End Set
    End Property

    <XmlAttribute("y2")> Public Property Y2() As Integer
        Get
            Return m_y2
        End Get
        Set(ByVal value As Integer)
            m_y2 = value
        End Set
    End Property

    ''' <summary>
    ''' For the example report's line from 10,45 to 390,45, this gives left 10, top 45, width 381
    ''' and height 1. The box is in report units, not pixels.
    ''' </summary>
    <XmlIgnore()> Public Overrides ReadOnly Property Bounds() As Rectangle
        Get
            ' At least one unit wide and high, so a straight line still meets the visible area.
            Return New Rectangle(Math.Min(m_x1, m_x2), Math.Min(m_y1, m_y2), Math.Abs(m_x2 - m_x1) + 1, Math.Abs(m_y2 - m_y1) + 1)
        End Get
    End Property

    ''' <summary>
    ''' Each coordinate becomes coordinate × zoomFactor + offset, rounded by CInt. For example, x1
    ''' 10 at zoom 0.5 and offset 20 draws at 25. The pen keeps its default width of 1 at every zoom
    ''' and is disposed after the call.
    ''' </summary>
    Public Overrides Sub Draw(ByVal gx As Graphics, ByVal zoomFactor As Single, ByVal offsetX As Integer, ByVal offsetY As Integer)
        Using p As New Pen(Color.Black)
            gx.DrawLine(p, CInt(m_x1 * zoomFactor + offsetX), CInt(m_y1 * zoomFactor + offsetY), CInt(m_x2 * zoomFactor + offsetX), CInt(m_y2 * zoomFactor + offsetY))
        End Using
    End Sub
End Class

' Draws an image file, scaled and aligned inside a rectangle, as a serializable print command
' whose fields map to short XML attributes. The bitmap is loaded from the path held in T on the
' first Draw. It is kept until ClearGraphics disposes it, after which the next Draw loads the file
' again. When loading fails, Draw outputs a thick black box with red error text in place of the
' image. Bounds is built from Left, Top, Width and Height on its first read and then cached.
Imports System.Drawing
Imports System.Xml.Serialization
Imports Norlanor

<XmlType("DI")> Public Class DrawImageCommand
  Inherits PrintCommandObject

  Private m_x As Integer
  Private m_y As Integer
  Private m_w As Integer
  Private m_h As Integer
  Private m_a As Integer
  Private m_n As String
  Private m_bounds As Rectangle = Rectangle.Empty
  Private m_bitmap As Bitmap

  <XmlAttribute("x")> _
  Public Property Left() As Integer
    Get
      Return m_x
    End Get
    Set(ByVal value As Integer)
      m_x = value
    End Set
  End Property

  <XmlAttribute("y")> _
  Public Property Top() As Integer
    Get
      Return m_y
    End Get
    Set(ByVal value As Integer)
      m_y = value
    End Set
  End Property

  <XmlAttribute("w")> _
  Public Property Width() As Integer
    Get
      Return m_w
    End Get
    Set(ByVal value As Integer)
      m_w = value
    End Set
  End Property

  <XmlAttribute("h")> _
  Public Property Height() As Integer
    Get
      Return m_h
    End Get
    Set(ByVal value As Integer)
      m_h = value
    End Set
  End Property

  <XmlAttribute("a")> _
  Public Property A() As Integer
    Get
      Return m_a
    End Get
    Set(ByVal value As Integer)
      m_a = value
    End Set
  End Property

  <XmlAttribute("n")> _
  Public Property T() As String
    Get
      Return m_n
    End Get
    Set(ByVal value As String)
      m_n = value
    End Set
  End Property

  <XmlIgnore> _
  Public Overrides ReadOnly Property Bounds() As Rectangle
    Get
      ' The value is cached once it is non-empty, so later changes to Left, Top, Width or Height
      ' do not change Bounds.
      If m_bounds = Rectangle.Empty Then
        m_bounds = New Rectangle(Left, Top, Width, Height)
      End If
      Return m_bounds
    End Get
  End Property

  Public Overrides Sub Draw(ByVal gx As System.Drawing.Graphics, ByVal zoomFactor As Single, ByVal offsetX As Integer, ByVal offsetY As Integer)
    ' This is set only when this call tried to load the file and failed; m_bitmap stays Nothing
    ' after a failure, so every later Draw tries the file again.
    Dim flErrLoading As Boolean = False
    If m_bitmap Is Nothing Then
      Try
        GC.Collect()
        ' Force garbage collect before loading new bmp to free any that are not in use.
        m_bitmap = New Bitmap(m_n)
      Catch
        flErrLoading = True
      End Try
    End If
    ' Position and size are scaled by zoomFactor and the offset is added: x 100 at zoom 1.5 with
    ' offsetX 10 gives a left edge of 160, and a width of 200 becomes 300.
    Dim boundingBox As New Rectangle(CInt(m_x * zoomFactor + offsetX), CInt(m_y * zoomFactor + offsetY), CInt(m_w * zoomFactor), CInt(m_h * zoomFactor))
    If Not m_bitmap Is Nothing Then


      ' A is cast to Alignment to place the scaled image inside the box.
      NorlanorDraw.DrawImageScaledAligned(m_bitmap, CType(m_a, Alignment), boundingBox, gx)

    ElseIf flErrLoading Then
      Dim borderPen As New Pen(Color.Black)
      borderPen.Width = 4

      gx.DrawRectangle(borderPen, boundingBox)

      Dim b As New SolidBrush(Color.Red)
      ' The error text size follows the zoom: 16 at zoom 1 and 8 at zoom 0.5.
      Dim errorFont As New Font(FontFamily.GenericMonospace, 16 * zoomFactor, FontStyle.Regular)
      NorlanorDraw.DrawStringAligned("IMAGE LOAD ERROR", errorFont, b, Alignment.MidCenter, boundingBox, gx, True)
      borderPen.Dispose()
      b.Dispose()
      errorFont.Dispose()
    End If
  End Sub

  Public Overrides Sub ClearGraphics()
    If Not m_bitmap Is Nothing Then
      m_bitmap.Dispose()
      m_bitmap = Nothing
    End If

    MyBase.ClearGraphics()
  End Sub

  Public Sub New()
    MyBase.New()
  End Sub


End Class

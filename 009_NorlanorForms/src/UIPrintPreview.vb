' Shows a print report as a preview that can be panned and zoomed, with six arrow and zoom icons
' drawn in a strip along its bottom. Assigning PrintReportHeader deserializes the header's command
' XML into a report and resets the offsets. OnResize lays out the preview and icon rectangles and
' drops the cached bitmaps. OnPaint rebuilds those bitmaps lazily, draws the report off-screen and
' copies the result to the screen. Icon clicks and mouse drags change the offsets or zoom, and
' CheckOffsets clamps them and asks for a repaint.
Imports Norlanor.Forms.Printing
Imports System.IO
Imports System.Xml.Serialization
Public Class UIPrintPreview
    Inherits UIControlBase
    Implements IDataBoundControl
    Dim m_rectPreview As Rectangle
    Dim m_bmpReportBuffer As Bitmap
    Dim m_gxReportBuffer As Graphics
    ''' <summary>
    ''' Hit rectangles in icon order: left, up, down, right, zoom in, zoom out; indexes 0 to 5 are
    ''' the ones read and written.
    ''' </summary>
    Dim m_rectIcon(6) As Rectangle
    Dim m_icon(6) As Bitmap
    Dim m_bmpIconBuffer As Bitmap
    ''' <summary>
    ''' The offsets give where the report's origin is drawn inside the preview. The mouse pair is
    ''' the last drag anchor, and the min pair is the lowest offset allowed at the current zoom.
    ''' </summary>
    Dim m_offsetX, m_offsetY, m_mouseX, m_mouseY, m_minoffsetY, m_minoffsetX As Int32
    ''' <summary>
    ''' Zoom starts at 1 and changes in steps of 0.25; CheckOffsets keeps it between 0.25 and 2.5.
    ''' </summary>
    Dim m_zoomFactor As Single = 1
    Dim m_zoomIncrement As Single = 0.25
    Dim m_dataSourcePropertyName As String
    Dim m_PrintReportHeader As PrintReportHeader
    Dim m_report As PrintReport
    Public Property DataSourcePropertyName() As String Implements Norlanor.Forms.IDataBoundControl.DataSourcePropertyName
        Get
            Return m_dataSourcePropertyName
        End Get
        Set(ByVal Value As String)
            m_dataSourcePropertyName = Value
        End Set
    End Property
    Public Property PrintReportHeader() As PrintReportHeader
        Get
            Return m_PrintReportHeader
        End Get
        Set(ByVal Value As PrintReportHeader)
            m_PrintReportHeader = Value
            If m_PrintReportHeader Is Nothing = False Then
                ' Malformed XML makes Deserialize throw, so the setter fails and no report is set
                ' up.
                Dim objStreamReader As New StringReader(m_PrintReportHeader.PrintCommands)
                m_report = DirectCast(New XmlSerializer(GetType(PrintReport)).Deserialize(objStreamReader), PrintReport)
                objStreamReader.Close()
                If m_report Is Nothing = False Then
                    m_report.Initialize()
                    ' A new report starts 5 units in from the top-left, and CheckOffsets then
                    ' clamps this against the report's size.
                    m_minoffsetX = 5
                    m_minoffsetY = 5
                    m_offsetX = 5
                    m_offsetY = 5
                    CheckOffsets()
                End If
            End If
        End Set
    End Property
    Public Sub New()
        MyBase.New()

    End Sub
    ''' <summary>
    ''' Releases every cached bitmap, so the next OnPaint rebuilds them at the current preview size.
    ''' </summary>
    Protected Friend Overrides Sub DisposeGraphicsBuffers()
        MyBase.DisposeGraphicsBuffers()

        If m_gxReportBuffer Is Nothing = False Then
            m_gxReportBuffer.Dispose()

            m_gxReportBuffer = Nothing
        End If

        If m_bmpReportBuffer Is Nothing = False Then
            m_bmpReportBuffer.Dispose()

            m_bmpReportBuffer = Nothing
        End If

        If m_bmpIconBuffer Is Nothing = False Then
            m_bmpIconBuffer.Dispose()

            m_bmpIconBuffer = Nothing
        End If

        For i As Int32 = 0 To 5
            If m_icon(i) Is Nothing = False Then
                m_icon(i).Dispose()
                m_icon(i) = Nothing
            End If
        Next

    End Sub

    Protected Overrides Sub OnPaintBackground(ByVal pevent As System.Windows.Forms.PaintEventArgs)
        'skip, we do it in onpaint
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        MyBase.OnPaint(e)
        ' The report buffer is created at the preview size and reused between paints until
        ' DisposeGraphicsBuffers drops it.
        If m_bmpReportBuffer Is Nothing = True Then
            m_bmpReportBuffer = New Bitmap(m_rectPreview.Width, m_rectPreview.Height)
            m_gxReportBuffer = Graphics.FromImage(m_bmpReportBuffer)
            m_gxReportBuffer.Clear(Color.White)
        End If
        ' Icons are loaded from embedded resources once and drawn into a strip bitmap of scaled
        ' height 40. Each icon is placed at its hit rectangle's X and centred vertically in the
        ' strip.
        If m_icon(0) Is Nothing = True Then
            m_icon(0) = New Bitmap(System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("leftarrow_64.png"))
            m_icon(1) = New Bitmap(System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("uparrow_64.png"))
            m_icon(2) = New Bitmap(System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("downarrow_64.png"))
            m_icon(3) = New Bitmap(System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("rightarrow_64.png"))
            m_icon(4) = New Bitmap(System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("zoom_in_64.png"))
            m_icon(5) = New Bitmap(System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("zoom_out_64.png"))
            If m_bmpIconBuffer Is Nothing = False Then
                m_bmpIconBuffer.Dispose()
                m_bmpIconBuffer = Nothing
            End If
            m_bmpIconBuffer = New Bitmap(m_rectPreview.Width, NorlanorDraw.ScaleCoordinate(40))
            Dim gx As Graphics = Graphics.FromImage(m_bmpIconBuffer)
            gx.Clear(Color.White)
            Dim iconSize As Int32 = NorlanorDraw.ScaleCoordinate(32)
            Dim iconSource As New Rectangle(0, 0, 64, 64)
            For i As Int32 = 0 To 5
                ' Example at a scale of 1: strip height 40 and icon size 32 give a Y of 4, and the
                ' 64 by 64 source is scaled to the hit rectangle's size.
                Dim iconDest As New Rectangle(m_rectIcon(i).X, (m_bmpIconBuffer.Height - iconSize) \ 2, m_rectIcon(i).Width, m_rectIcon(i).Height)
                gx.DrawImage(m_icon(i), iconDest, iconSource, GraphicsUnit.Pixel)

            Next
            gx.Dispose()

        End If

        If m_report Is Nothing = False Then
            ' The report draws itself into the whole buffer at the current zoom and offsets. The
            ' icon strip is then blended over the bottom edge and a black frame is drawn.
            m_report.Draw(m_gxReportBuffer, m_zoomFactor, m_offsetX, m_offsetY, m_rectPreview.Width, m_rectPreview.Height, Color.White, Color.Black)

            NorlanorDraw.DrawImageAlpha(m_gxReportBuffer, m_bmpIconBuffer, m_rectPreview.Left, m_rectPreview.Bottom - m_bmpIconBuffer.Height, 60)
            Using borderPen As New Pen(Color.Black) With {.Width = 6}
                m_gxReportBuffer.DrawRectangle(borderPen, 0, 0, m_rectPreview.Width, m_rectPreview.Height)
            End Using
            e.Graphics.DrawImage(m_bmpReportBuffer, m_rectPreview.X, m_rectPreview.Y)

        End If

        ' The copy to the screen runs whether or not a report exists. Without a report it shows
        ' the white cleared buffer or whatever was last drawn into it.
        e.Graphics.DrawImage(m_bmpReportBuffer, m_rectPreview.X, m_rectPreview.Y)
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
        ' A press inside the preview records the anchor that OnMouseMove measures drags from.
        If m_rectPreview.Contains(e.X, e.Y) Then
            m_mouseX = e.X
            m_mouseY = e.Y
        End If
        MyBase.OnMouseDown(e)
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim i As Int32 = 0
        Dim Icon As Boolean = False
        ' Finds the first icon rectangle that contains the release point; i ends at 6 when none
        ' does.
        While i <= 5 AndAlso m_rectIcon(i).Contains(e.X, e.Y) = False
            i = i + 1
        End While
        If i <= 5 Then
            Icon = True
        End If
        If Icon Then
            Select Case i
                ' Arrows pan by half the preview. Left raises the X offset, which moves the report
                ' right to bring its left part into view. Example: a preview 300 wide adds 150.
                Case 0
                    'left arrow
                    m_offsetX = m_offsetX + m_rectPreview.Width \ 2
                Case 1
                    'up arrow
                    m_offsetY = m_offsetY + m_rectPreview.Height \ 2
                Case 2
                    'down arrow
                    m_offsetY = m_offsetY - m_rectPreview.Height \ 2
                Case 3
                    'right arrow
                    m_offsetX = m_offsetX - m_rectPreview.Width \ 2
                Case 4
                    'zoom in
                    m_zoomFactor = m_zoomFactor + m_zoomIncrement
                Case 5
                    'zoom out
                    m_zoomFactor = m_zoomFactor - m_zoomIncrement
            End Select
            ' Runs after every icon action, so zoom limits and offset bounds always follow the
            ' change.
            CheckOffsets()
        End If
        MyBase.OnMouseUp(e)
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs)
        If m_rectPreview.Contains(e.X, e.Y) = False Then
            MyBase.OnMouseMove(e)
            Exit Sub
        End If
        ' Movement of 20 units or less on both axes is ignored. Past that, the offset moves by the
        ' full distance from the anchor and the anchor moves to the current point.
        If Math.Abs(e.X - m_mouseX) > 20 Or Math.Abs(e.Y - m_mouseY) > 20 Then
            m_offsetX = m_offsetX + e.X - m_mouseX
            m_offsetY = m_offsetY + e.Y - m_mouseY
            m_mouseX = e.X
            m_mouseY = e.Y
            CheckOffsets()
        End If


        MyBase.OnMouseMove(e)
    End Sub

    Protected Overrides Sub OnResize(ByVal e As System.EventArgs)
        MyBase.OnResize(e)
        ' Sizes of 10 or less are ignored, which keeps the previous layout and buffers.
        If Width > 10 AndAlso Height > 10 Then
            m_rectPreview = New Rectangle(0, 0, Width, Height)
            Dim iconSizeY As Int32 = NorlanorDraw.ScaleCoordinate(32)
            ' Six icons share the width with five equal gaps and sit 2 units above the bottom
            ' edge. Example: width 300 and icon size 32 give a gap of (300-192)\5 = 21, so the
            ' icons start at 0, 53, 106 and so on.
            Dim spacer As Int32 = (m_rectPreview.Width - 6 * iconSizeY) \ 5
            For i As Int32 = 0 To 5
                m_rectIcon(i) = New Rectangle(m_rectPreview.X + (i * iconSizeY) + (i * spacer), m_rectPreview.Bottom - iconSizeY - 2, iconSizeY, iconSizeY)
            Next

            ' The buffers depend on the preview size, so they are dropped here and rebuilt at the
            ' next paint.
            DisposeGraphicsBuffers()
            GC.Collect()
            CheckOffsets()
        End If
    End Sub
    Private Sub CheckOffsets()
        If m_report Is Nothing Then
            Exit Sub
        End If
        ' Zoom is kept between one and ten increments.
        If m_zoomFactor < m_zoomIncrement Then
            m_zoomFactor = m_zoomIncrement
        End If
        If m_zoomFactor > m_zoomIncrement * 10 Then
            m_zoomFactor = m_zoomIncrement * 10
        End If
        Dim iconSize As Int32 = NorlanorDraw.ScaleCoordinate(40)
        ' The lowest offset lets the report's far edge come a scaled 40 units short of the preview
        ' edge. Example: preview 300, report width 400 at zoom 1 and icon size 40 give 300-400-40
        ' = -140.
        m_minoffsetX = m_rectPreview.Width - CInt(m_report.Width * m_zoomFactor) - iconSize
        m_minoffsetY = m_rectPreview.Height - CInt(m_report.Height * m_zoomFactor) - iconSize


        ' Capping the minimum at iconSize first means it never exceeds the upper bound. The lower
        ' bound is applied last, so each offset ends between the minimum and iconSize.
        If m_minoffsetX > iconSize Then
            m_minoffsetX = iconSize
        End If
        If m_minoffsetY > iconSize Then
            m_minoffsetY = iconSize
        End If
        If m_offsetX > iconSize Then
            m_offsetX = iconSize
        End If
        If m_offsetY > iconSize Then
            m_offsetY = iconSize
        End If

        If m_offsetX < m_minoffsetX Then
            m_offsetX = m_minoffsetX
        End If
        If m_offsetY < m_minoffsetY Then
            m_offsetY = m_minoffsetY
        End If
        ' Repaints only the preview area.
        Invalidate(m_rectPreview)
    End Sub
    Friend Sub ApplyConfig(ByVal config As Norlanor.Forms.Config.cUIPrintPreview)
        MyBase.ApplyConfig(config)
        Me.DataSourcePropertyName = config.DataSourcePropertyName
    End Sub
End Class

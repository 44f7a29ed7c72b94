''' <summary>
''' Shows a strip of tab headers and one UITabPage at a time. Visibility and z-order of the pages
''' are switched through SelectedIndex. Headers are painted into an off-screen bitmap (m_bmpTabs) on
''' each paint and copied above or below the pages. Header rectangles are rebuilt by
''' RecalculateTabRectangles only when m_rectanglesDirty is set, by adding, showing or hiding tabs,
''' culture changes and panel resets. Horizontal scrolling is tracked by _leftmostTab and
''' _leftOffSet, which arrow clicks, SelectedIndex and ApplyCulture update. DrawTabs draws with the
''' brushes, pen and fonts that ApplyTheme creates, so ApplyTheme has to run before the first paint.
''' </summary>
Public Class UITab
    Inherits UIControlBase
    Implements IExtendedFocusControl

    ''' <summary>
    ''' Color.DeepPink (the constructor default) is treated by DrawTabs as a marker meaning "clear
    ''' with the parent's BackColor" rather than as a real color.
    ''' </summary>
    Public Property BackgroundColor() As Color
        Get
            Return _backgroundColor
        End Get
        Set(ByVal value As Color)
            _backgroundColor = value
        End Set
    End Property

#Region " Variables "

    ' // Private Variables
    Private _autoWidth As Boolean
    Private _tabPosition As TabStyle
    ''' <summary>
    ''' Index into m_TabPages of the shown page; -1 when SelectFirstAvailableTab finds no enabled
    ''' visible tab.
    ''' </summary>
    Private _selectedIndex As Integer
    ''' <summary>
    ''' Arrow hit areas in tab-bitmap coordinates near the right edge; they are not shifted by
    ''' _leftOffSet.
    ''' </summary>
    Private _rectLeftArrow As Rectangle
    Private _rectRightArrow As Rectangle
    ''' <summary>
    ''' Index of the first tab at the left edge after scrolling; only ScrollTabsLeft/Right and
    ''' ApplyCulture change it.
    ''' </summary>
    Private _leftmostTab As Integer
    ''' <summary>
    ''' Pixel shift, zero or negative once scrolled, added to each TabRect.Left when drawing and
    ''' subtracted from the mouse x when hit testing.
    ''' </summary>
    Private _leftOffSet As Integer
    ''' <summary>
    ''' Both arrow flags are recomputed by each DrawTabs call, so OnMouseUp acts on the state of the
    ''' last paint.
    ''' </summary>
    Private _ShowLeftArrow As Boolean
    Private _ShowRightArrow As Boolean
    ''' <summary>
    ''' Re-sorted with UITabPageIndexComparer after every AddTab, so indices follow the comparer's
    ''' order, not the order of insertion.
    ''' </summary>
    Private m_TabPages As List(Of UITabPage) = New List(Of UITabPage)
    Private _useSelectedColors As Boolean
    Private _ShowArrows As Boolean
    Private _tabAreaHeight As Integer
    Private _backgroundColor As Color

    Private _textAlign As Alignment
    Private _iconAlign As Alignment

    ''' <summary>
    ''' Theme font key for the selected tab's text, resolved into m_fontSelected by ApplyTheme.
    ''' </summary>
    Private m_fontSelectedSK As String
    Private m_isMovingNextFocus As Boolean


    ' // Themed resources
    Private m_brushBorder As SolidBrush
    Private m_brushBorderFocus As SolidBrush
    Private m_brushTab As SolidBrush
    Private m_brushTabSelected As SolidBrush
    Private m_brushHighlight As SolidBrush
    Private m_brushText As SolidBrush
    Private m_brushTextSelected As SolidBrush
    Private m_brushShadow As SolidBrush
    Private m_penLine As Pen
    Private m_fontSelected As Font

    '    // Tab painting stuff
    Private m_bmpLeft As Bitmap
    Private m_bmpRight As Bitmap
    ''' <summary>
    ''' Header image sized Width x _tabAreaHeight, created lazily in OnPaint and discarded by
    ''' DisposeGraphicsBuffers, so a size change is picked up on the next paint.
    ''' </summary>
    Private m_bmpTabs As Bitmap
    Private m_gxTabs As Graphics
    ''' <summary>
    ''' Its color key makes one color transparent when the arrow bitmaps are drawn.
    ''' </summary>
    Private m_imgAtt As System.Drawing.Imaging.ImageAttributes

    ' // Sizing info
    Private m_cornerRadius As Integer
    Private m_shadowDepth As Integer
    Private m_iconPadding As Integer
    Private m_sidePadding As Integer
    ''' <summary>
    ''' Starts True so that the first DrawTabs computes the header rectangles before anything is
    ''' drawn.
    ''' </summary>
    Private m_rectanglesDirty As Boolean = True

    ' // Control State
    Private m_GotKeyDown As Boolean

#End Region

#Region " Properties "

    Public Enum TabStyle
        Bottom = 0
        Top = 1
    End Enum

    ''' <summary>
    ''' Records the direction of the last focus move started by the Up or Down key in OnKeyUp.
    ''' </summary>
    Public Property IsMovingNext() As Boolean Implements IExtendedFocusControl.IsMovingNext
        Get
            Return m_isMovingNextFocus
        End Get
        Set(ByVal value As Boolean)
            m_isMovingNextFocus = value
        End Set
    End Property

    ''' <summary>
    ''' When True, all visible tabs share one width that fills the control, and SelectedIndex skips
    ''' its scroll-into-view loop.
    ''' </summary>
    Public Property AutoWidth() As Boolean
        Get
            Return _autoWidth
        End Get
        Set(ByVal value As Boolean)
            _autoWidth = value
        End Set
    End Property

    Public Property TextAlign() As Alignment
        Get
            Return _textAlign
        End Get
        Set(ByVal value As Alignment)
            _textAlign = value
        End Set
    End Property

    Public Property IconAlign() As Alignment
        Get
            Return _iconAlign
        End Get
        Set(ByVal value As Alignment)
            _iconAlign = value
        End Set
    End Property

    ''' <summary>
    ''' The header bitmap's height depends on this value, so the buffers are dropped and rebuilt on
    ''' the next paint; the pages are then resized to the new header height.
    ''' </summary>
    Public Property TabAreaHeight() As Integer
        Get
            Return _tabAreaHeight
        End Get
        Set(ByVal Value As Integer)
            _tabAreaHeight = Value
            DisposeGraphicsBuffers()
            ReseUIPanels()
        End Set
    End Property

    ' // Should UITab display scroll arrows?
    Public Property ShowScrollArrows() As Boolean
        Get
            Return _ShowArrows
        End Get
        Set(ByVal Value As Boolean)
            _ShowArrows = Value
        End Set
    End Property

    ''' <summary>
    ''' Only stores the flag and repaints.
    ''' </summary>
    Public Property UseSelectedColors() As Boolean
        Get
            Return _useSelectedColors
        End Get
        Set(ByVal Value As Boolean)
            _useSelectedColors = Value
            Invalidate()
        End Set
    End Property

    ' // Where are the tabs positioned
    Public Property TabPosition() As TabStyle
        Get
            Return _tabPosition
        End Get
        Set(ByVal Value As TabStyle)
            ' ReseUIPanels moves every page below the header strip (Top) or to y=1 above it
            ' (Bottom).
            _tabPosition = Value
            ReseUIPanels()
        End Set
    End Property

    Public Property SelectedTabName() As String
        Get
            ' With no selection (-1) the name is the empty string.
            If _selectedIndex >= 0 Then
                Return m_TabPages(_selectedIndex).Name
            Else
                Return ""
            End If
        End Get
        Set(ByVal Value As String)
            ' Names are matched without regard to case; an unknown name leaves the selection
            ' unchanged.
            Dim idx As Integer = GetTabIndexByName(Value)
            If idx < 0 Then Exit Property
            Me.SelectedIndex = idx
        End Set
    End Property

    ' // The UITab index
    Public Property SelectedIndex() As Integer
        Get
            Return _selectedIndex
        End Get
        Set(ByVal Value As Integer)
            ' // Set new index and bring it to the front
            Dim i As Integer
            ' No range check is made: every page whose index differs is hidden and sent back, so
            ' -1 hides all pages.
            _selectedIndex = Value
            For i = 0 To m_TabPages.Count - 1
                If i <> _selectedIndex Then
                    m_TabPages(i).Visible = False
                    m_TabPages(i).SendToBack()
                Else
                    m_TabPages(i).Visible = True
                    m_TabPages(i).BringToFront()
                End If
            Next

            ' // Find out how far left we have to move to show the selected tab
            If Not _autoWidth AndAlso _selectedIndex >= 0 AndAlso _selectedIndex < m_TabPages.Count Then
                Dim startX As Integer
                Dim endX As Integer

                ' Each pass finds the visible span [startX, endX] in unscrolled coordinates,
                ' starting at the leftmost tab, and scrolls by one tab until the selected tab
                ' fits. Example at scale 1, Width 200, three 80-px tabs at x 1, 78 and 155:
                ' selecting tab 2 gives endX 161 < Right 235, so the loop scrolls right once; then
                ' startX 78 and endX 238, and the loop stops.
                Do
                    startX = m_TabPages(_leftmostTab).TabRect.Left()

                    endX = startX
                    Dim j As Integer = _leftmostTab

                    ' Sums whole tab widths until the span passes the control width or the tabs
                    ' run out.
                    Do While j < m_TabPages.Count AndAlso endX < Me.Width + startX
                        endX += m_TabPages(j).TabRect.Width
                        j += 1
                    Loop

                    ' // This is to make sure we don't scroll tabs to the left if
                    '    // it's possible to show all to the right.
                    If endX >= Me.Width + startX + 8 Then
                        endX -= m_TabPages(j - 1).TabRect.Width
                    End If

                    ' // A selected tab that is already leftmost is as far into view as it can get
                    If _leftmostTab = _selectedIndex Then Exit Do

                    ' // Find the tab to the left
                    If m_TabPages(_selectedIndex).TabRect.Left < startX Then
                        ' Each scroll moves _leftmostTab by one, so the next pass recomputes
                        ' startX from the new leftmost tab.
                        ScrollTabsLeft()
                        ' // Find the tab to the right
                    ElseIf m_TabPages(_selectedIndex).TabRect.Right > endX Then
                        ScrollTabsRight()
                    End If

                Loop While m_TabPages(_selectedIndex).TabRect.Left < startX Or m_TabPages(_selectedIndex).TabRect.Right > endX
            End If

            ' The event carries Value as passed in and the name read through SelectedTabName after
            ' the update.
            Invalidate()

            ' // Tell any listeners about our shiny new index
            RaiseEvent SelectedIndexChanged(Me, Value, SelectedTabName)
        End Set
    End Property

    ' // Event that gets raised whenever a new index is selected
    Public Event SelectedIndexChanged(ByVal sender As Object, ByVal selectedIndex As Integer, ByVal selectedTabName As String)

#End Region

#Region " Code "

    Public Sub New()
        MyBase.New()

        ' Only theme keys are set here; the actual fonts are looked up in ApplyTheme.
        Me.FontSK = "small"
        m_fontSelectedSK = "smallbold"
        _tabAreaHeight = 35
        _backgroundColor = Color.DeepPink
        _tabPosition = TabStyle.Top
        ' Uses the unscaled width at construction; ScaleControl later replaces both rectangles
        ' with scaled sizes.
        _rectLeftArrow = New Rectangle(Me.Width - 33, 2, 16, 16)
        _rectRightArrow = New Rectangle(Me.Width - 17, 2, 16, 16)
        m_imgAtt = New System.Drawing.Imaging.ImageAttributes()
        ' The arrow color key is DeepPink until ApplyTheme replaces it with the theme's
        ' "transparent" color.
        m_imgAtt.SetColorKey(Color.DeepPink, Color.DeepPink)
        _textAlign = Alignment.MidCenter
        _iconAlign = Alignment.MidLeft
        ' Corner radius, shadow depth and paddings are scaled once for the display here.
        m_cornerRadius = NorlanorDraw.ScaleCoordinate(5)
        m_shadowDepth = NorlanorDraw.ScaleCoordinate(3)
        m_iconPadding = NorlanorDraw.ScaleCoordinate(4)
        m_sidePadding = NorlanorDraw.ScaleCoordinate(3)
    End Sub

    Protected Overrides Sub Finalize()
        Try
            ' Dispose(False) skips the managed cleanup block and only suppresses nothing and calls
            ' the base.
            Me.Dispose(False)
        Catch ex As Exception
            Throw New Exception("Error in UITab.Finalize", ex)
        End Try
    End Sub

    ''' <summary>
    ''' TabAreaHeight is set before TabPosition; both setters call ReseUIPanels, so the pages end up
    ''' laid out for the final height and side.
    ''' </summary>
    Friend Sub ApplyConfig(ByVal config As Config.cUITab)
        MyBase.ApplyConfig(config)

        Dim uiTab As UITab = Me
        uiTab.AutoWidth = config.AutoWidth
        uiTab.TabAreaHeight = config.TabAreaHeight
        uiTab.IconAlign = config.IconAlign
        uiTab.TextAlign = config.TextAlign
        uiTab.TabPosition = If(config.TabsOnTop, TabStyle.Top, TabStyle.Bottom)
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)

        ' The bitmap is created lazily at the current size; ReseUIPanels also marks the rectangles
        ' dirty so DrawTabs recomputes them.
        If m_bmpTabs Is Nothing Then

            m_bmpTabs = New Bitmap(Width, _tabAreaHeight)
            m_gxTabs = Graphics.FromImage(m_bmpTabs)
            ReseUIPanels()
        End If
        ' // Always redraw.
        DrawTabs()

        ' The header image is copied to the bottom or top strip, and a border line is drawn in
        ' control coordinates on the opposite edge.
        Select Case _tabPosition
            Case TabStyle.Bottom
                ' // Copy the tab image to the screen
                e.Graphics.DrawImage(m_bmpTabs, 0, Height - _tabAreaHeight)
                ' // Draw a line between the tabs and the panel
                e.Graphics.DrawLine(m_penLine, 0, 0, Width, 0)
            Case TabStyle.Top
                e.Graphics.DrawImage(m_bmpTabs, 0, 0)
                ' // Draw a line between the tabs and the panel
                e.Graphics.DrawLine(m_penLine, 0, Height - 1, Width, Height - 1)
        End Select

        MyBase.OnPaint(e)

    End Sub

    ''' <summary>
    ''' Attached to every page by AddTab; it draws only the left and right edges, with a pen created
    ''' and disposed on each paint.
    ''' </summary>
    Private Sub panel_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim panel As Panel = sender

        Dim penLine As Pen = New Pen(Color.Black)
        ' // Draw a box around the panel
        e.Graphics.DrawLine(penLine, 0, 0, 0, panel.Height - 1)
        e.Graphics.DrawLine(penLine, panel.Width - 1, 0, panel.Width - 1, panel.Height - 1)
        penLine.Dispose()
    End Sub

    ''' <summary>
    ''' Converts the click into tab-bitmap coordinates, tests the arrows first, then searches the
    ''' headers.
    ''' </summary>
    Protected Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim i As Integer

        Dim y As Integer = 0
        Dim x As Integer = 0

        ' // Adjust x and y values; Also, return if xy is not on tab head
        Select Case _tabPosition
            Case TabStyle.Bottom
                ' Example: Height 300, _tabAreaHeight 35, click at Y 280 gives y 15 inside the
                ' strip; x removes the scroll shift to match unscrolled TabRect values.
                y = e.Y - Height + _tabAreaHeight
                x = e.X - _leftOffSet
            Case TabStyle.Top
                y = e.Y
                x = e.X - _leftOffSet
        End Select


        ' The arrow test uses the raw e.X because the arrows are drawn at fixed bitmap positions
        ' and do not scroll.
        If (_ShowRightArrow Or _ShowLeftArrow) AndAlso _rectRightArrow.Contains(e.X, y) Then
            ' // Scroll tabs right
            ScrollTabsRight()
        ElseIf (_ShowRightArrow Or _ShowLeftArrow) AndAlso _rectLeftArrow.Contains(e.X, y) Then
            ' // Scroll tabs left
            ScrollTabsLeft()
        Else
            ' // Loop through all the tabs
            i = 0
            Dim found As Boolean = False

            ' Linear search for the first header rectangle that contains the point.
            Do While i < m_TabPages.Count AndAlso Not found
                ' // Is the point contained in this tab?
                If Not m_TabPages(i).TabRect.Contains(x, y) Then
                    i = i + 1
                Else
                    found = True
                End If
            Loop

            ' // If the point was on a tab, select it
            If found AndAlso m_TabPages(i).Enabled Then
                ' Focus is taken before the index changes, so the new tab is painted with the
                ' focus border; clicks on disabled tabs do nothing.
                Focus()
                SelectedIndex = i
            End If
        End If

        MyBase.OnMouseUp(e)
    End Sub

    ''' <summary>
    ''' Redraws the whole header bitmap: background, unselected tabs, separator line, selected tab,
    ''' then arrows.
    ''' </summary>
    Private Sub DrawTabs()
        ' Rectangles are rebuilt lazily here rather than at each change.
        If m_rectanglesDirty Then Me.RecalculateTabRectangles()

        ' // Clean the tab image
        If _backgroundColor.Equals(Color.DeepPink) Then
            ' Relies on Parent being set when the marker color is in use.
            m_gxTabs.Clear(MyBase.Parent.BackColor)
        Else
            m_gxTabs.Clear(_backgroundColor)
        End If

        Dim i As Integer

        ' // Paint all the normal tabs
        For i = m_TabPages.Count - 1 To 0 Step -1
            ' Unselected tabs are drawn from last to first, so each lower-index tab is painted
            ' over the overlapping edge of its right neighbor.
            If Not (i = _selectedIndex) Then DrawSingleTab(i)
        Next i

        ' The separator runs along the edge next to the pages; the selected tab is drawn after it
        ' so that it covers the line.
        If _tabPosition = TabStyle.Top Then
            ' // Draw a line between the tabs and the panel
            m_gxTabs.DrawLine(m_penLine, 0, _tabAreaHeight - 1, Width, _tabAreaHeight - 1)
        Else
            m_gxTabs.DrawLine(m_penLine, 0, 0, Width, 0)
        End If
        If _selectedIndex >= 0 AndAlso _selectedIndex < m_TabPages.Count Then DrawSingleTab((_selectedIndex))

        ' // Draw the right and left buttons
        _ShowLeftArrow = _leftmostTab > 0

        ' Sums the remaining visible headers from the leftmost tab, less the 3-px overlap per tab.
        Dim totalWidth As Integer = 0

        ' // Find the total width of all the headings
        For i = _leftmostTab To m_TabPages.Count - 1
            If m_TabPages(i).TabVisible Then totalWidth += (m_TabPages(i).TabRect.Width - NorlanorDraw.ScaleCoordinate(3))
        Next

        ' Example at scale 1, Width 200: totalWidth 180 needs no right arrow unless the left arrow
        ' is shown, because the arrow box leaves only 168 px.
        _ShowRightArrow = (totalWidth > Width) OrElse (totalWidth > (Width - NorlanorDraw.ScaleCoordinate(32)) And _ShowLeftArrow)

        ' Arrows appear only when ShowScrollArrows is on, scrolling is possible and both arrow
        ' bitmaps exist.
        If _ShowArrows AndAlso (_ShowLeftArrow Or _ShowRightArrow) AndAlso ((m_bmpLeft IsNot Nothing) And (m_bmpRight IsNot Nothing)) Then

            ' A light-gray box about 34 scaled px wide is filled and outlined at the right edge,
            ' behind both arrows.
            Dim brushArrowBack As New SolidBrush(Color.LightGray)
            If _tabPosition = TabStyle.Top Then
                ' // Clear the area between the arrows of any previous arrows
                m_gxTabs.FillRectangle(brushArrowBack, Width - NorlanorDraw.ScaleCoordinate(34), NorlanorDraw.ScaleCoordinate(2), NorlanorDraw.ScaleCoordinate(34), _tabAreaHeight - NorlanorDraw.ScaleCoordinate(2))
                ' // Draw a box around the panel
                m_gxTabs.DrawRectangle(m_penLine, Width - NorlanorDraw.ScaleCoordinate(35), NorlanorDraw.ScaleCoordinate(1), NorlanorDraw.ScaleCoordinate(34), _tabAreaHeight - NorlanorDraw.ScaleCoordinate(2))
            Else
                ' // Clear the area between the arrows of any previous arrows
                m_gxTabs.FillRectangle(brushArrowBack, Width - NorlanorDraw.ScaleCoordinate(34), NorlanorDraw.ScaleCoordinate(1), NorlanorDraw.ScaleCoordinate(34), _tabAreaHeight - NorlanorDraw.ScaleCoordinate(2))
                ' // Draw a box around the panel
                m_gxTabs.DrawRectangle(m_penLine, Width - NorlanorDraw.ScaleCoordinate(35), 0, NorlanorDraw.ScaleCoordinate(34), _tabAreaHeight - NorlanorDraw.ScaleCoordinate(2))
            End If
            brushArrowBack.Dispose()

            ' // Draw the left arrow
            m_gxTabs.DrawImage(m_bmpLeft, _rectLeftArrow, 0, 0, m_bmpLeft.Width, m_bmpLeft.Height, GraphicsUnit.Pixel, m_imgAtt)

            ' // Draw the right arrow
            m_gxTabs.DrawImage(m_bmpRight, _rectRightArrow, 0, 0, m_bmpRight.Width, m_bmpRight.Height, GraphicsUnit.Pixel, m_imgAtt)
        End If
    End Sub

    ''' <summary>
    ''' Paints one header at its scrolled position; rect is the rounded tab body and r2 the inner
    ''' area for the icon and text.
    ''' </summary>
    Private Sub DrawSingleTab(ByVal index As Integer)

        Dim tabPage As UITabPage = m_TabPages(index)

        ' Hidden tabs are skipped and keep only a 1-px placeholder rectangle.
        If Not (tabPage.TabVisible) Then Exit Sub

        ' // Get the correct display rectangle
        Dim r1 As New Rectangle(tabPage.TabRect.Left + _leftOffSet, tabPage.TabRect.Top, tabPage.TabRect.Width, tabPage.TabRect.Height)

        ' // Draw filled rectangle
        Dim rect As Rectangle
        Dim r2 As Rectangle

        ' Each rect is two corner radii taller than the strip and pushed past the edge next to the
        ' pages, so only the outer rounded corners show; selected and unselected tabs differ by a
        ' 3-px vertical offset.
        If index = _selectedIndex Then
            If TabPosition = TabStyle.Top Then
                rect = New Rectangle(r1.X, r1.Y, r1.Width, r1.Height + m_cornerRadius * 2)
                ' r2 is inset by side padding, shadow depth and fixed scaled margins, with the 5/7
                ' and 8/10 margins following the same 3-px shift as rect.
                r2 = New Rectangle(r1.X + NorlanorDraw.ScaleCoordinate(4) + m_sidePadding, r1.Y + NorlanorDraw.ScaleCoordinate(5), r1.Width - m_shadowDepth - NorlanorDraw.ScaleCoordinate(6) - m_sidePadding * 2, r1.Height - m_shadowDepth - NorlanorDraw.ScaleCoordinate(7))
            Else
                rect = New Rectangle(r1.X, r1.Y + NorlanorDraw.ScaleCoordinate(3) - m_cornerRadius * 2, r1.Width, r1.Height + m_cornerRadius * 2)
                r2 = New Rectangle(r1.X + NorlanorDraw.ScaleCoordinate(4) + m_sidePadding, r1.Y + NorlanorDraw.ScaleCoordinate(8), r1.Width - m_shadowDepth - NorlanorDraw.ScaleCoordinate(6) - m_sidePadding * 2, r1.Height - m_shadowDepth - NorlanorDraw.ScaleCoordinate(10))
            End If


            ' The focus border brush marks the selected tab only while the control has focus.
            If Focused Then
                NorlanorDraw.FillRoundedRectangle3D(m_gxTabs, rect, m_cornerRadius, NorlanorDraw.ScaleCoordinate(3), m_brushBorderFocus, m_brushTabSelected, m_brushHighlight, m_brushShadow)
            Else
                NorlanorDraw.FillRoundedRectangle3D(m_gxTabs, rect, m_cornerRadius, NorlanorDraw.ScaleCoordinate(3), m_brushBorder, m_brushTabSelected, m_brushHighlight, m_brushShadow)
            End If
        Else
            ' // Draw non selected tabs
            If TabPosition = TabStyle.Top Then
                rect = New Rectangle(r1.X, r1.Y + NorlanorDraw.ScaleCoordinate(3), r1.Width, r1.Height + m_cornerRadius * 2)
                r2 = New Rectangle(r1.X + NorlanorDraw.ScaleCoordinate(4) + m_sidePadding, r1.Y + NorlanorDraw.ScaleCoordinate(8), r1.Width - m_shadowDepth - NorlanorDraw.ScaleCoordinate(6) - m_sidePadding * 2, r1.Height - m_shadowDepth - NorlanorDraw.ScaleCoordinate(10))
            Else
                rect = New Rectangle(r1.X, r1.Y - m_cornerRadius * 2, r1.Width, r1.Height + m_cornerRadius * 2)
                r2 = New Rectangle(r1.X + NorlanorDraw.ScaleCoordinate(4) + m_sidePadding, r1.Y + NorlanorDraw.ScaleCoordinate(5), r1.Width - m_shadowDepth - NorlanorDraw.ScaleCoordinate(6) - m_sidePadding * 2, r1.Height - m_shadowDepth - NorlanorDraw.ScaleCoordinate(7))
            End If

            NorlanorDraw.FillRoundedRectangle3D(m_gxTabs, rect, m_cornerRadius, NorlanorDraw.ScaleCoordinate(3), m_brushBorder, m_brushTab, m_brushHighlight, m_brushShadow)
        End If

        ' // Paint icon image, if any
        If tabPage.IconSK.Length > 0 Then
            ' // Load the image from the theme
            Dim sourceImage As Bitmap = ThemeManager.CurrentTheme.GetImage(tabPage.IconSK)

            ' Alignment is tested as bit flags: an icon sharing bits with TopRight trims r2 on the
            ' right, otherwise one sharing none with TopCenter moves r2's left edge, and a
            ' centered icon leaves r2 as is. Example: icon 16 wide, padding 4, r2 at X 10 width
            ' 100, left case gives X 30, width 80.
            If sourceImage IsNot Nothing Then
                NorlanorDraw.DrawImageAligned(sourceImage, _iconAlign, r2, m_gxTabs, ThemeManager.CurrentTheme.GetColor("transparent"))
                If (_iconAlign And Alignment.TopRight) <> 0 Then
                    r2 = New Rectangle(r2.X, r2.Y, r2.Width - sourceImage.Width - m_iconPadding, r2.Height)
                ElseIf (_iconAlign And Alignment.TopCenter) = 0 Then
                    r2 = New Rectangle(r2.X + sourceImage.Width + m_iconPadding, r2.Y, r2.Width - sourceImage.Width - m_iconPadding, r2.Height)
                End If
            End If
        End If

        ' The selected tab uses the bold selected font and the selected text brush.
        If index = _selectedIndex Then
            ' // Figure out if we should use selected colors
            NorlanorDraw.DrawStringAligned(tabPage.Text, m_fontSelected, m_brushTextSelected, _textAlign, r2, m_gxTabs, _autoWidth)
        Else
            NorlanorDraw.DrawStringAligned(tabPage.Text, Me.Font, m_brushText, _textAlign, r2, m_gxTabs, _autoWidth)
        End If
    End Sub

    ' // New Z order for panels and header
    Private Sub RecalculateTabRectangles()
        ' Header rectangles are kept in unscrolled coordinates, and adjacent visible tabs overlap
        ' by ScaleCoordinate(3).
        If _autoWidth Then
            Dim i As Integer
            Dim visibleTabs As Integer = 0

            ' // Find the total number of tabs
            For i = 0 To m_TabPages.Count - 1
                If Not m_TabPages(i).TabVisible Then Continue For
                visibleTabs += 1
            Next

            If visibleTabs > 0 Then
                ' // Calculate the width, all atabs are set to the same width
                Dim w As Integer = ((Width - NorlanorDraw.ScaleCoordinate(4)) + ((visibleTabs - 1) * NorlanorDraw.ScaleCoordinate(3))) \ visibleTabs

                Dim x As Integer = NorlanorDraw.ScaleCoordinate(2)

                ' // Update tabs for new size
                For i = 0 To m_TabPages.Count - 1
                    If Not m_TabPages(i).TabVisible Then
                        ' Hidden tabs get a 1-px rectangle at the current x and do not advance it.
                        m_TabPages(i).TabRect = New Rectangle(x, 0, NorlanorDraw.ScaleCoordinate(1), _tabAreaHeight)
                    Else
                        m_TabPages(i).TabRect = New Rectangle(x, 0, w, _tabAreaHeight)
                        x += (w - NorlanorDraw.ScaleCoordinate(3))
                    End If
                Next
            End If

        Else
            ' // Calculate the tab header widths
            ' // Variable tab width.. width best fitting the content
            Dim w As Integer

            Dim x As Integer = NorlanorDraw.ScaleCoordinate(1)

            Dim i As Integer

            For i = 0 To m_TabPages.Count - 1

                If Not m_TabPages(i).TabVisible Then
                    m_TabPages(i).TabRect = New Rectangle(x, 0, NorlanorDraw.ScaleCoordinate(1), _tabAreaHeight)
                    Continue For
                End If

                ' A throwaway 1x1 bitmap supplies a Graphics only for MeasureString; the bold font
                ' is used when loaded so the width also fits the selected state.
                Dim bmpCalc As New Bitmap(1, 1)
                Dim gxCalc As Graphics = Graphics.FromImage(bmpCalc)
                w = If(m_fontSelected IsNot Nothing, CInt(gxCalc.MeasureString(m_TabPages(i).Text, m_fontSelected).Width + NorlanorDraw.ScaleCoordinate(10) + m_sidePadding * 2), CInt(gxCalc.MeasureString(m_TabPages(i).Text, Me.Font).Width + NorlanorDraw.ScaleCoordinate(10) + m_sidePadding * 2))
                gxCalc.Dispose()
                bmpCalc.Dispose()

                ' // Add width of icon if present
                If (m_TabPages(i).IconSK.Length > 0) Then

                    ' // Load the image from the theme
                    Dim sourceImage As Bitmap = ThemeManager.CurrentTheme.GetImage(m_TabPages(i).IconSK)
                    If sourceImage IsNot Nothing Then
                        w += m_iconPadding + sourceImage.Width
                    Else
                        ' An icon key whose image is not found still reserves 32 scaled px.
                        w += m_iconPadding + NorlanorDraw.ScaleCoordinate(32)
                    End If
                End If

                m_TabPages(i).TabRect = New Rectangle(x, 0, w, _tabAreaHeight)
                ' Advancing by the width less 3 makes the next tab overlap this one.
                x += (w - NorlanorDraw.ScaleCoordinate(3))
            Next
        End If

        m_rectanglesDirty = False
        Invalidate()
    End Sub

    ' // Add a new tab to the tab collection and display
    Public Sub AddTab(ByVal tp As UITabPage)

        ' // Add the tab header
        Dim panel As UITabPage = tp
        ' The page becomes a child of this control before it is placed under or over the header
        ' strip.
        panel.Parent = Me

        Select Case _tabPosition
            Case TabStyle.Bottom
                panel.Bounds = New Rectangle(0, NorlanorDraw.ScaleCoordinate(1), Width, Height - _tabAreaHeight + NorlanorDraw.ScaleCoordinate(1))
            Case TabStyle.Top
                panel.Bounds = New Rectangle(0, _tabAreaHeight, Width, Height - _tabAreaHeight + NorlanorDraw.ScaleCoordinate(1))
        End Select

        ' New pages start hidden; SelectFirstAvailableTab below decides which page shows.
        panel.Visible = False
        panel.SendToBack()

        AddHandler panel.Paint, AddressOf panel_Paint

        ' // Add the panel to our tabpages
        m_TabPages.Add(tp)
        ' Sorting can shift existing indices, which is why the selection is chosen afresh below.
        m_TabPages.Sort(New UITabPageIndexComparer)

        m_rectanglesDirty = True

        ' Every add resets the selection to the first enabled visible tab, so an earlier selection
        ' is lost.
        SelectFirstAvailableTab()
    End Sub

    ''' <summary>
    ''' Case-insensitive search through ToLower that returns the first match, or -1; a Nothing name
    ''' raises a NullReferenceException on ToLower.
    ''' </summary>
    Public Function GetTabIndexByName(ByVal tabName As String) As Integer
        ' // Get the tab page object
        Dim i As Integer
        Dim found As Boolean = False
        For i = 0 To m_TabPages.Count - 1
            If Not m_TabPages(i).Name.ToLower.Equals(tabName.ToLower) Then Continue For
            found = True
            Exit For
        Next

        If Not found Then Return -1

        Return i
    End Function

    Public Function GetTabPage(ByVal tabName As String) As UITabPage
        ' An unknown name gives -1, which the index overload turns into Nothing.
        Return GetTabPage(GetTabIndexByName(tabName))
    End Function

    Public Function GetTabPage(ByVal index As Integer) As UITabPage
        If (index >= 0) And (index < m_TabPages.Count) Then Return m_TabPages(index)

        Return Nothing
    End Function

    ' // Enable a tab by name
    Public Sub EnableTab(ByVal tabName As String, ByVal enable As Boolean)
        ' Unknown names only trigger a repaint.
        Dim idx As Integer = GetTabIndexByName(tabName)
        If idx >= 0 Then

            ' // Enable/disable tab
            m_TabPages(idx).Enabled = enable

            ' // If we disable the current tab, find the first available one
            If Not (enable OrElse idx <> _selectedIndex) Then
                ' Reached only when the selected tab is being disabled; the first enabled visible
                ' tab takes over, and if none exists the selection stays where it is.
                Dim i As Integer
                For i = 0 To m_TabPages.Count - 1
                    If m_TabPages(i).Enabled And m_TabPages(i).TabVisible Then
                        SelectedIndex = i
                        Exit For
                    End If
                Next
            End If
        End If

        Invalidate()
    End Sub

    ' // Hide a tab by name
    Public Sub HideTab(ByVal tabName As String)
        ' Hiding marks the rectangles dirty so that the remaining headers close the gap on the
        ' next paint.
        Dim idx As Integer = GetTabIndexByName(tabName)
        If idx >= 0 Then

            ' // Show/Hide the tab
            m_TabPages(idx).TabVisible = False
            m_rectanglesDirty = True

            ' // If we hide the current tab, find the first available one
            If idx = _selectedIndex Then
                ' When the hidden tab was selected, the first enabled visible tab is selected;
                ' with none left, the index stays on the hidden tab.
                Dim i As Integer
                For i = 0 To m_TabPages.Count - 1
                    If m_TabPages(i).Enabled And m_TabPages(i).TabVisible Then
                        SelectedIndex = i
                        Exit For
                    End If
                Next
            End If
        End If

        Invalidate()
    End Sub

    ' // Show a tab by name
    Public Sub ShowTab(ByVal tabName As String)
        ' Showing a tab does not change the selection.
        Dim idx As Integer = GetTabIndexByName(tabName)
        If idx < 0 Then Exit Sub

        m_TabPages(idx).TabVisible = True
        m_rectanglesDirty = True
        Invalidate()
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then

                ' Releases the header buffers, then the themed resources and the page list, only
                ' on an explicit Dispose.
                If m_gxTabs IsNot Nothing Then
                    m_gxTabs.Dispose()
                    m_gxTabs = Nothing
                End If

                If m_bmpTabs IsNot Nothing Then
                    m_bmpTabs.Dispose()
                    m_bmpTabs = Nothing
                End If

                If m_bmpLeft IsNot Nothing Then
                    ' Only the references to the arrow bitmaps are dropped here.
                    m_bmpLeft = Nothing
                End If

                If m_bmpRight IsNot Nothing Then
                    m_bmpRight = Nothing
                End If

                FreeThemedResources()

                If m_TabPages IsNot Nothing Then
                    m_TabPages.Clear()
                    m_TabPages = Nothing
                End If
            End If
        Catch ex As Exception
            ' An explicit Dispose wraps the error; from the finalizer the same exception is
            ' rethrown.
            If disposing Then
                Throw New Exception("Error in UITab.Dispose", ex)
            Else
                Throw ex
            End If
        Finally
            ' The base Dispose runs in every case, including after an exception.
            If disposing Then GC.SuppressFinalize(Me)
            MyBase.Dispose(disposing)
        End Try
    End Sub

#Region " Focus Handling "

    Protected Overrides Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs)
        ' Paired with the check in OnKeyUp.
        m_GotKeyDown = True
        MyBase.OnKeyDown(e)
    End Sub

    Protected Overrides Sub OnKeyUp(ByVal e As KeyEventArgs)
        ' A key pressed elsewhere and released after focus arrived here is ignored, because no
        ' KeyDown set the flag.
        If m_GotKeyDown Then
            Dim tabIdx As Integer = -1

            Dim isBlocked As Boolean = False

            ' Arrow keys are marked handled; Case Else clears the flag for other keys.
            e.Handled = True

            Select Case e.KeyCode
                Case Keys.Left
                    ' Walks left past hidden or disabled tabs; isBlocked turns True on the nearest
                    ' usable one. Example: selected 3, tab 2 disabled, tab 1 usable gives 1; with
                    ' none, the selection stays.
                    tabIdx = _selectedIndex - 1

                    Do While Not isBlocked And tabIdx >= 0
                        If Not m_TabPages(tabIdx).TabVisible OrElse Not m_TabPages(tabIdx).Enabled Then
                            tabIdx -= 1
                            Continue Do
                        End If
                        isBlocked = True
                    Loop
                Case Keys.Up
                    ' Up leaves the control with IsMovingNext False, backward for top tabs and
                    ' forward for bottom tabs.
                    If TabPosition = TabStyle.Top Then
                        m_isMovingNextFocus = False
                        Me.TopLevelControl.SelectNextControl(Me, False, True, True, True)
                    Else
                        m_isMovingNextFocus = False
                        Me.TopLevelControl.SelectNextControl(Me, True, True, True, True)
                    End If
                Case Keys.Right
                    tabIdx = _selectedIndex + 1

                    ' Same search as Left, walking toward the end of the list.
                    Do While Not isBlocked And tabIdx < m_TabPages.Count
                        If Not m_TabPages(tabIdx).TabVisible OrElse Not m_TabPages(tabIdx).Enabled Then
                            tabIdx += 1
                            Continue Do
                        End If
                        isBlocked = True
                    Loop
                Case Keys.Down
                    ' Down sets IsMovingNext True and moves focus forward; for bottom tabs nested
                    ' children are not searched.
                    If TabPosition = TabStyle.Top Then
                        m_isMovingNextFocus = True
                        Me.TopLevelControl.SelectNextControl(Me, True, True, True, True)
                    Else
                        m_isMovingNextFocus = True
                        Me.TopLevelControl.SelectNextControl(Me, True, True, False, True)
                    End If
                Case Else
                    e.Handled = False
            End Select


            ' The index changes only when the search found a usable tab.
            If isBlocked Then
                SelectedIndex = tabIdx
                Invalidate()
            End If
        End If

        ' Cleared after every key-up so the next release needs its own press.
        m_GotKeyDown = False
        MyBase.OnKeyUp(e)

    End Sub

#End Region

#Region " Private Functions "

    ' // Scrolls the tabs to the left
    Private Sub ScrollTabsRight()
        ' Moves the view one tab further along: _leftmostTab goes up by one and the offset drops
        ' by that tab's width less the overlap (80 becomes -77 at scale 1); it stops at the last
        ' tab.
        If _leftmostTab >= m_TabPages.Count - 1 Then Exit Sub

        _leftOffSet -= (m_TabPages(_leftmostTab).TabRect.Width - NorlanorDraw.ScaleCoordinate(3))

        _leftmostTab += 1

        Invalidate()

    End Sub

    ' // Scroll the tabs to the right
    Private Sub ScrollTabsLeft()

        ' Inverse of ScrollTabsRight, adding back the previous tab's width less the overlap; it
        ' stops at tab 0.
        If _leftmostTab <= 0 Then Exit Sub
        _leftOffSet += (m_TabPages(_leftmostTab - 1).TabRect.Width - NorlanorDraw.ScaleCoordinate(3))

        _leftmostTab -= 1

        Invalidate()

    End Sub

    Public Overrides Sub ApplyTheme()
        ' Old brushes, pen and image attributes are disposed before new ones replace them.
        FreeThemedResources()

        MyBase.ApplyTheme()

        ' Each brush and pen is built from a named theme color; DrawTabs and DrawSingleTab use
        ' them without null checks.
        m_brushBorder = New SolidBrush(ThemeManager.CurrentTheme.GetColor("border"))
        m_brushBorderFocus = New SolidBrush(ThemeManager.CurrentTheme.GetColor("focus"))
        m_brushHighlight = New SolidBrush(ThemeManager.CurrentTheme.GetColor("highlight"))
        m_brushShadow = New SolidBrush(ThemeManager.CurrentTheme.GetColor("shadow"))
        m_brushTab = New SolidBrush(ThemeManager.CurrentTheme.GetColor("tab.back"))
        m_brushTabSelected = New SolidBrush(ThemeManager.CurrentTheme.GetColor("tab.back.selected"))
        m_brushText = New SolidBrush(ThemeManager.CurrentTheme.GetColor("tab.text"))
        m_brushTextSelected = New SolidBrush(ThemeManager.CurrentTheme.GetColor("tab.text.selected"))
        m_penLine = New Pen(ThemeManager.CurrentTheme.GetColor("border"))

        Font = ThemeManager.CurrentTheme.GetFont(FontSK)
        m_fontSelected = ThemeManager.CurrentTheme.GetFont(m_fontSelectedSK)

        ' FreeThemedResources disposes m_imgAtt, so it is recreated before the theme's transparent
        ' key is applied.
        If m_imgAtt Is Nothing Then
            m_imgAtt = New System.Drawing.Imaging.ImageAttributes()
        End If
        m_imgAtt.SetColorKey(ThemeManager.CurrentTheme.GetColor("transparent"), ThemeManager.CurrentTheme.GetColor("transparent"))
    End Sub

    Public Overrides Sub ApplyCulture()
        ' Page texts may change with culture, so the widths are marked dirty and the scroll is
        ' reset to the first tab.
        For i As Integer = 0 To m_TabPages.Count - 1
            m_TabPages(i).ApplyCulture()
        Next

        m_rectanglesDirty = True

        _leftmostTab = 0
        _leftOffSet = 0

        ' Reassigning the same index re-runs the scroll-into-view logic and raises
        ' SelectedIndexChanged again.
        SelectedIndex = _selectedIndex

        Invalidate()
    End Sub

    Protected Overrides Sub OnEnabledChanged(ByVal e As System.EventArgs)
        MyBase.OnEnabledChanged(e)
        Invalidate()
    End Sub

    ''' <summary>
    ''' Example: Height 300 and _tabAreaHeight 35 give every page height 266, with Top 35 for top
    ''' tabs or 1 for bottom tabs; widths are unchanged.
    ''' </summary>
    Private Sub ReseUIPanels()
        ' // If the UITab height has changed, update the size of the panels
        Dim i As Integer
        For i = 0 To m_TabPages.Count - 1
            m_TabPages(i).Height = Height - _tabAreaHeight + 1
            If _tabPosition = TabStyle.Top Then
                m_TabPages(i).Top = _tabAreaHeight
            Else
                m_TabPages(i).Top = 1
            End If
        Next i

        m_rectanglesDirty = True
        Invalidate()
    End Sub

    ''' <summary>
    ''' Picks the first tab that is both visible and enabled, or -1 when there is none, which hides
    ''' every page through the SelectedIndex setter.
    ''' </summary>
    Public Sub SelectFirstAvailableTab()
        ' // Select the tab if it's visible
        Dim i As Integer
        Dim blnFound As Boolean = False
        For i = 0 To m_TabPages.Count - 1
            If Not (m_TabPages(i).TabVisible) OrElse Not (m_TabPages(i).Enabled) Then Continue For
            blnFound = True
            Exit For
        Next

        If blnFound Then
            SelectedIndex = i
        Else
            SelectedIndex = -1
        End If
    End Sub

    Protected Overrides Sub ScaleControl(ByVal factor As System.Drawing.SizeF, ByVal specified As System.Windows.Forms.BoundsSpecified)

        ' The base scales the bounds first, so Width is already scaled when the arrows are
        ' repositioned from the right edge.
        MyBase.ScaleControl(factor, specified)
        _rectLeftArrow = New Rectangle(Me.Width - NorlanorDraw.ScaleCoordinate(33), NorlanorDraw.ScaleCoordinate(2), NorlanorDraw.ScaleCoordinate(16), NorlanorDraw.ScaleCoordinate(16))
        _rectRightArrow = New Rectangle(Me.Width - NorlanorDraw.ScaleCoordinate(17), NorlanorDraw.ScaleCoordinate(2), NorlanorDraw.ScaleCoordinate(16), NorlanorDraw.ScaleCoordinate(16))

        ' The header height goes through ScaleCoordinate once for each call of this method.
        _tabAreaHeight = NorlanorDraw.ScaleCoordinate(_tabAreaHeight)
        ReseUIPanels()

        m_rectanglesDirty = True
    End Sub

    ''' <summary>
    ''' Frees the header bitmap and its Graphics; OnPaint rebuilds them at the current size on the
    ''' next paint.
    ''' </summary>
    Protected Friend Overrides Sub DisposeGraphicsBuffers()
        MyBase.DisposeGraphicsBuffers()

        If m_gxTabs IsNot Nothing Then
            m_gxTabs.Dispose()
            m_gxTabs = Nothing
        End If

        If m_bmpTabs IsNot Nothing Then
            m_bmpTabs.Dispose()
            m_bmpTabs = Nothing
        End If

    End Sub

    Private Sub FreeThemedResources()
        ' // Reset to default control font
        Me.Font = Nothing
        ' The selected font reference is only cleared, not disposed.
        m_fontSelected = Nothing

        If m_brushBorder IsNot Nothing Then
            m_brushBorder.Dispose()
            m_brushBorder = Nothing
        End If

        If m_brushBorderFocus IsNot Nothing Then
            m_brushBorderFocus.Dispose()
            m_brushBorderFocus = Nothing
        End If

        If m_brushHighlight IsNot Nothing Then
            m_brushHighlight.Dispose()
            m_brushHighlight = Nothing
        End If

        If m_brushShadow IsNot Nothing Then
            m_brushShadow.Dispose()
            m_brushShadow = Nothing
        End If

        If m_brushTab IsNot Nothing Then
            m_brushTab.Dispose()
            m_brushTab = Nothing
        End If

        If m_brushTabSelected IsNot Nothing Then
            m_brushTabSelected.Dispose()
            m_brushTabSelected = Nothing
        End If

        If m_brushText IsNot Nothing Then
            m_brushText.Dispose()
            m_brushText = Nothing
        End If

        If m_brushTextSelected IsNot Nothing Then
            m_brushTextSelected.Dispose()
            m_brushTextSelected = Nothing
        End If

        If m_penLine IsNot Nothing Then
            m_penLine.Dispose()
            m_penLine = Nothing
        End If

        ' Disposed here, so ApplyTheme has to recreate it before arrows can be drawn.
        If m_imgAtt IsNot Nothing Then
            m_imgAtt.Dispose()
            m_imgAtt = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Repaints at once so the selected tab switches between the focus and the normal border brush.
    ''' </summary>
    Private Sub eTab_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.GotFocus
        Refresh()
    End Sub

    Private Sub eTab_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LostFocus
        Refresh()
    End Sub

#End Region

    ''' <summary>
    ''' Both arguments are ignored; the control only repaints to show the focus border.
    ''' </summary>
    Public Sub GotFocusEX(ByVal previousTabIndex As Integer, ByVal previousControlIsMovingNext As Boolean) Implements IExtendedFocusControl.GotFocusEX
        Refresh()
    End Sub
#End Region

End Class

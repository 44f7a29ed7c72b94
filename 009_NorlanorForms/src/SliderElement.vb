' Shows an integer property of a data object as a horizontal or vertical slider, and writes
' changes made by pointer input back to that property. Each OnDrawContent call remembers the data
' object, recomputes the track and indicator geometry from m_bounds, reads and clamps the property
' value, and then Render draws the track, the fill, the ticks and the indicator. ProcessMouse
' relies on the geometry and data object left by the last draw, so it needs to follow at least one
' draw. The brushes and pen that Render uses are created by ApplyTheme and released by
' FreeThemedResources, which Dispose also calls.
Imports System.Xml.Serialization
Imports System.Drawing
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Windows.Forms


Public Class SliderElement
  Inherits UIElementBase

#Region "Properties"
  Private m_propertyName As String
  Public Property PropertyName() As String
    Get
      Return m_propertyName
    End Get
    Set(ByVal Value As String)
      m_propertyName = Value
    End Set
  End Property

  Private m_MinValue As Integer
  Public Property MinValue() As Integer
    Get
      Return m_MinValue
    End Get
    Set(ByVal Value As Integer)
      m_MinValue = Value
    End Set
  End Property

  Private m_MaxValue As Integer
  Public Property MaxValue() As Integer
    Get
      Return m_MaxValue
    End Get
    Set(ByVal Value As Integer)
      m_MaxValue = Value
    End Set
  End Property

  Private m_showTicks As Boolean
  Public Property ShowTicks() As Boolean
    Get
      Return m_showTicks
    End Get
    Set(ByVal Value As Boolean)
      m_showTicks = Value
    End Set
  End Property

  Private m_TickIntervalPct As Integer
  Public Property TickIntervalPct() As Integer
    Get
      Return m_TickIntervalPct
    End Get
    Set(ByVal Value As Integer)
      m_TickIntervalPct = Value
    End Set
  End Property

#End Region

#Region "Private vars"

  ''' <summary>
  ''' These are created by ApplyTheme and disposed by FreeThemedResources; Render needs them, so
  ''' ApplyTheme must run before the first draw.
  ''' </summary>
  Private m_brushBorder As SolidBrush
  Private m_brushShadow As SolidBrush
  Private m_brushHighlight As SolidBrush
  Private m_brushFocus As SolidBrush
  Private m_brushButton As SolidBrush
  Private m_brushTrackEmpty As SolidBrush
  Private m_brushTrackFill As SolidBrush
  Private m_penTick As Pen
  Private m_value As Integer
  ''' <summary>
  ''' Geometry is kept in element coordinates without the draw offsets, which Render adds only when
  ''' painting.
  ''' </summary>
  Private m_TrackX As Integer
  Private m_TrackY As Integer
  Private m_TrackW As Integer
  Private m_TrackH As Integer
  Private m_IndicatorX As Integer
  Private m_IndicatorY As Integer
  Private m_IndicatorW As Integer
  Private m_IndicatorH As Integer
  Private m_IsVertical As Boolean
  ''' <summary>
  ''' These are the track ends for MinValue and MaxValue. On a vertical slider MinValue sits at the
  ''' bottom, so MinValuePixel is the larger number.
  ''' </summary>
  Private m_MinValuePixel As Integer
  Private m_MaxValuePixel As Integer
  Private m_ValuePixel As Integer
  ''' <summary>
  ''' This is the data object from the most recent draw; ProcessMouse writes the new value into it.
  ''' </summary>
  Private m_CurrentDataObject As Object
#End Region

#Region "Construction/Destruction"
  Public Sub New()
    MyBase.IsSelectable = True
  End Sub

  Protected Overrides Sub Finalize()
    Try
      Try
        Dispose(False)
      Catch ex As Exception
        Throw New Exception("Error in SliderElement.Finalize - See Inner Exception for details.", ex)
      End Try
    Finally
      MyBase.Finalize()
    End Try
  End Sub


#Region "IDisposable"

  ''' <summary>
  ''' The base Dispose runs in the Finally block whether or not releasing the themed resources
  ''' throws.
  ''' </summary>
  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    Try

      ' Release any freeform managed objects created here
      If disposing Then
        Me.FreeThemedResources()
        m_CurrentDataObject = Nothing
      End If

    Catch ex As Exception
      If disposing Then
        Throw New Exception("Error in SliderElement.Dispose - See Inner Exception for details.", ex)
      Else
        Throw ex
      End If
    Finally
      ' Call down to base class
      MyBase.Dispose(disposing)
      If disposing Then
        GC.SuppressFinalize(Me)
      End If
    End Try
  End Sub
#End Region
#End Region

#Region "Output"

  Private Sub CalculateRectangles()
    ' The screen scale factor is rounded to a whole number by CInt, so the indicator is 20 pixels
    ' thick times that number.
    Dim chromeBorderSize As Integer = CInt(NorlanorCore.Instance.EnvironmentManager.ScreenScaleFactor)
    ' A slider is vertical only when its bounds are taller than they are wide; a square one is
    ' horizontal.
    m_IsVertical = (Me.m_bounds.Height > Me.m_bounds.Width)


    ' For example, vertical bounds 40 by 100 at 0,0 with scale 1 give an indicator of 40 by 20 and
    ' a track 10 wide and 80 high. The indicator length is left off the track so the indicator can
    ' centre on either end.
    If m_IsVertical Then
      m_IndicatorW = Me.m_bounds.Width
      m_IndicatorH = 20 * chromeBorderSize
      m_TrackW = m_IndicatorW \ 4
      m_TrackH = Me.m_bounds.Height - m_IndicatorH
    Else
      m_IndicatorW = 20 * chromeBorderSize
      m_IndicatorH = Me.m_bounds.Height
      m_TrackW = Me.m_bounds.Width - m_IndicatorW
      m_TrackH = m_IndicatorH \ 4
    End If

    ' This centres the track in the bounds; with the example above, the track starts at x 15 and y
    ' 10.
    m_TrackX = Me.m_bounds.X + (Me.m_bounds.Width - m_TrackW) \ 2
    m_TrackY = Me.m_bounds.Y + (Me.m_bounds.Height - m_TrackH) \ 2

    If m_IsVertical Then
      ' With the example above, MinValue maps to y 90 and MaxValue to y 10.
      m_MinValuePixel = m_TrackY + m_TrackH
      m_MaxValuePixel = m_TrackY
    Else
      m_MinValuePixel = m_TrackX
      m_MaxValuePixel = m_TrackX + m_TrackW
    End If
  End Sub

  Private Sub CalculateValuePixel()
    ' The value position is found by linear interpolation. With horizontal bounds 120 by 30 at
    ' 0,0, the track runs from x 10 to x 110, so a value of 25 in the range 0 to 100 lands at 10 +
    ' 100 × 0.25 = 35. If MaxValue equals MinValue the division gives no finite number and the
    ' conversion fails.
    m_ValuePixel = CInt(m_MinValuePixel + (m_MaxValuePixel - m_MinValuePixel) * (CDbl(Me.m_value - Me.m_MinValue) / CDbl(Me.m_MaxValue - Me.m_MinValue)))
  End Sub

  Private Function CalculateTickPixel(ByVal TickPct As Integer) As Integer
    Return m_MinValuePixel + (m_MaxValuePixel - m_MinValuePixel) * TickPct
  End Function

  ''' <summary>
  ''' The coordinates must be in the same space as m_bounds, without draw offsets.
  ''' </summary>
  Public Sub ProcessMouse(ByVal mouseX As Integer, ByVal mouseY As Integer)
    ' A point outside the element is ignored. A point inside the bounds but past either end of the
    ' track is clamped below.
    If Not m_bounds.Contains(mouseX, mouseY) Then Exit Sub

    ' Calculate the length of the track
    Dim TrackLength As Integer = m_MaxValuePixel - m_MinValuePixel

    ' The offset is measured from the track start, the left or top end of the track. For a vertical slider
    ' TrackLength is negative, so the offset is negative and counts down from MaxValue. With
    ' bounds 100 high at y 0, TrackLength is -80 and the track starts at y 10; in range 0 to 100,
    ' a touch at y 50 gives -0.5 and a value of 50.
    Dim OffsetPct As Double = (If(Not m_IsVertical, CDbl(mouseX - m_MinValuePixel), CDbl(mouseY - m_MaxValuePixel))) / TrackLength
    Dim ValueRange As Integer = m_MaxValue - m_MinValue
    ' In the horizontal example, x 60 gives (60 − 10) / 100 = 0.5, which is a value of 50.
    m_value = (If(Not m_IsVertical, CInt(m_MinValue + ValueRange * OffsetPct), CInt(m_MaxValue + ValueRange * OffsetPct)))

    ' Needed because the offset can exceed the track length: a touch at y 100 gives -1.125, that is
    ' -12, clamped to 0.
    If m_value < m_MinValue Then m_value = m_MinValue
    ' In the horizontal example, x 115 gives 1.05, which is 105, clamped to 100.
    If m_value > m_MaxValue Then m_value = m_MaxValue

    ' m_value is updated even with no data object; it is written back only once a draw has
    ' supplied one.
    If m_CurrentDataObject Is Nothing Then Exit Sub

    Norlanor.Util.PropertyUtil.SetPropertyValue(m_CurrentDataObject, m_propertyName, m_value)

  End Sub


  Protected Overrides Sub OnDrawContent(ByVal gx As Graphics, ByVal offsetX As Integer, ByVal offsetY As Integer, ByVal dataSource As Object)

    ' Make sure the newly passed dataobject is the one we process mouse events for
    m_CurrentDataObject = dataSource
    ' Geometry is recomputed on every draw, so a change of bounds takes effect on the next paint.
    CalculateRectangles()

    Dim propertyValue As Object

    propertyValue = Norlanor.Util.PropertyUtil.GetPropertyValue(dataSource, m_propertyName)

    ' When the property is missing, nothing is drawn and m_value keeps its previous value.
    If propertyValue Is Nothing Then
      Exit Sub
    End If

    'Try to convert to integer
    Try
      ' A value that is not numeric is skipped. CInt rounds a numeric value to the nearest whole
      ' number, so 7.6 becomes 8.
      If Not IsNumeric(propertyValue) Then Exit Sub
      m_value = CInt(propertyValue)
      ' An out-of-range value is written back clamped, so the data object ends up within range:
      ' 150 with MaxValue 100 stores 100.
      If m_value > m_MaxValue Then
        m_value = m_MaxValue
        Norlanor.Util.PropertyUtil.SetPropertyValue(m_CurrentDataObject, m_propertyName, m_value)
      End If
      If m_value < m_MinValue Then
        m_value = m_MinValue
        Norlanor.Util.PropertyUtil.SetPropertyValue(m_CurrentDataObject, m_propertyName, m_value)
      End If

      ' Render runs inside the Try, so any failure while converting or drawing is swallowed and
      ' the element stays blank.
      Render(gx, offsetX, offsetY)
    Catch
    End Try
  End Sub

  Private Sub Render(ByVal gx As Graphics, ByVal offsetX As Integer, ByVal offsetY As Integer)

    ' Make sure we have all the values
    CalculateValuePixel()

    ' Based on the current value calculate the ValuePixel
    If m_IsVertical Then
      ' The indicator is centred on the value position: a value pixel of 50 with an indicator 20
      ' high gives a top of 40.
      m_IndicatorY = m_ValuePixel - m_IndicatorH \ 2
      m_IndicatorX = m_bounds.X
    Else
      m_IndicatorX = m_ValuePixel - m_IndicatorW \ 2
      m_IndicatorY = m_bounds.Y
    End If

    ' Render gfx track
    NorlanorDraw.FillRoundedRectangle(gx, m_brushTrackEmpty, m_TrackX + offsetX, m_TrackY + offsetY, m_TrackW, m_TrackH, NorlanorDraw.ScaleCoordinate(4))

    ' If needed, render filledin track part
    If m_IsVertical Then
      ' The vertical fill runs from the value position down to the MinValue end. The horizontal
      ' fill runs from the left end of the track to the value position, which is 25 wide at value
      ' pixel 35.
      NorlanorDraw.FillRoundedRectangle(gx, m_brushTrackFill, m_TrackX + offsetX, m_ValuePixel + offsetY, m_TrackW, m_MinValuePixel - m_ValuePixel, NorlanorDraw.ScaleCoordinate(4))
    Else
      NorlanorDraw.FillRoundedRectangle(gx, m_brushTrackFill, m_TrackX + offsetX, m_TrackY + offsetY, m_ValuePixel - m_TrackX, m_TrackH, NorlanorDraw.ScaleCoordinate(4))
    End If

    ' Render gfx Ticks if enabled
    If m_showTicks AndAlso m_TickIntervalPct > 0 Then

      ' Calculate the length of the track
      Dim TrackLength As Integer = m_MaxValuePixel - m_MinValuePixel

      ' Ticks skip both ends of the track. An interval of 25 gives ticks at 25, 50 and 75, while
      ' 30 gives 30 and 60. An interval of 50 or more gives at most one tick, and 100 or more
      ' gives none.
      Dim StartPct As Integer = m_TickIntervalPct
      Dim EndPct As Integer = 100 - m_TickIntervalPct
      Dim StartOffset As Integer = Me.m_TickIntervalPct

      For i As Integer = StartPct To EndPct Step StartOffset
        ' With the horizontal track from 10 to 110, the tick at 25 lands at x 35.
        Dim TickPixel As Integer = CInt(m_MinValuePixel + TrackLength * (i / 100.0))

        If m_IsVertical Then
          ' A vertical slider draws ticks to the left of the track; a horizontal slider draws them
          ' above it. Each tick is as long as the track is thick.
          gx.DrawLine(m_penTick, m_TrackX + offsetX - 3, TickPixel + offsetY, m_TrackX + offsetX - m_TrackW, TickPixel + offsetY)
        Else
          gx.DrawLine(m_penTick, TickPixel + offsetX, m_TrackY + offsetY - 3, TickPixel + offsetX, m_TrackY + offsetY - m_TrackH)
        End If
      Next
    End If

    ' Render Indicator 
    NorlanorDraw.FillRoundedRectangle3D(gx, m_IndicatorX + offsetX, m_IndicatorY + offsetY, m_IndicatorW, m_IndicatorH, NorlanorDraw.ScaleCoordinate(5), NorlanorDraw.ScaleCoordinate(2), m_brushBorder, m_brushButton, m_brushHighlight, m_brushShadow)

  End Sub

#End Region


#Region "Theme Management"
  ''' <summary>
  ''' Each object is disposed and set to Nothing, so a second call does nothing more.
  ''' </summary>
  Private Sub FreeThemedResources()
    If m_brushBorder Is Nothing = False Then
      m_brushBorder.Dispose()
      m_brushBorder = Nothing
    End If
    If m_brushFocus Is Nothing = False Then
      m_brushFocus.Dispose()
      m_brushFocus = Nothing
    End If
    If m_brushHighlight Is Nothing = False Then
      m_brushHighlight.Dispose()
      m_brushHighlight = Nothing
    End If
    If m_brushButton Is Nothing = False Then
      m_brushButton.Dispose()
      m_brushButton = Nothing
    End If
    If m_brushShadow Is Nothing = False Then
      m_brushShadow.Dispose()
      m_brushShadow = Nothing
    End If


    If m_brushTrackEmpty Is Nothing = False Then
      m_brushTrackEmpty.Dispose()
      m_brushTrackEmpty = Nothing
    End If

    If m_brushTrackFill Is Nothing = False Then
      m_brushTrackFill.Dispose()
      m_brushTrackFill = Nothing
    End If

    If m_penTick Is Nothing = False Then
      m_penTick.Dispose()
      m_penTick = Nothing
    End If

  End Sub

  Public Overrides Sub ApplyTheme()
    MyBase.ApplyTheme()
    ' The old objects are freed first, so each theme change replaces the brushes and pen instead
    ' of adding to them.
    FreeThemedResources()
    m_brushBorder = New SolidBrush(ThemeManager.CurrentTheme.GetColor("border"))
    m_brushShadow = New SolidBrush(ThemeManager.CurrentTheme.GetColor("shadow"))
    m_brushFocus = New SolidBrush(ThemeManager.CurrentTheme.GetColor("focus"))
    m_brushHighlight = New SolidBrush(ThemeManager.CurrentTheme.GetColor("highlight"))
    m_brushButton = New SolidBrush(ThemeManager.CurrentTheme.GetColor("button.back"))
    m_brushTrackEmpty = New SolidBrush(ThemeManager.CurrentTheme.GetColor("slider.track.empty"))
    m_brushTrackFill = New SolidBrush(ThemeManager.CurrentTheme.GetColor("slider.track.fill"))
    m_penTick = New Pen(ThemeManager.CurrentTheme.GetColor("slider.track.tick"))
  End Sub

#End Region


  Friend Overloads Sub ApplyConfig(ByVal config As Config.cSliderElement)

    ' Min and max are copied without checks here; the value is clamped to them on each draw.
    MyBase.ApplyConfig(config)

    Me.PropertyName = config.PropertyName
    Me.MinValue = config.MinValue
    Me.MaxValue = config.MaxValue
    Me.ShowTicks = config.ShowTicks
    Me.TickIntervalPct = config.TickIntervalPct

  End Sub

End Class

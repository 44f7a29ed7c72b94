' Draws a themed button as a 3D rounded rectangle with an optional icon and up to two text lines,
' each text taken from a resource key and optionally filled with values read from the bound data
' source. ApplyConfig copies settings and routes data sources to the first or second text, and
' ApplyTheme then loads fonts and icon and creates the brushes. OnDrawBackground rebuilds the
' cached rectangles through CalculateRectangles when offset or Bounds change. OnDrawContent only
' reads the cached interior, so it depends on the background having been drawn at the same offset.
' FreeThemedResources disposes the brushes on re-theme and on Dispose.
Imports System.Drawing

Public Class ButtonElement
  Inherits UIElementBase

#Region " Member Variables "
  ''' <summary>
  ''' Chooses the shifted pressed geometry in both OnDrawBackground and OnDrawContent, so the face
  ''' and its content move together.
  ''' </summary>
  Private m_isPressed As Boolean
  ''' <summary>
  ''' Keys ending in SK are looked up in the current theme by ApplyTheme; keys ending in RK are
  ''' resource keys resolved through CultureManager at draw time, and an empty text key suppresses
  ''' that text line.
  ''' </summary>
  Private m_font1SK As String
  Private m_font2SK As String
  Private m_text1RK As String
  Private m_text2RK As String
  Private m_iconSK As String
  Private m_iconAlign As Alignment
  Private m_text1Align As Alignment
  Private m_text2Align As Alignment

  ''' <summary>
  ''' Data sources whose values fill the placeholders of the first and second text; ApplyConfig
  ''' appends to them according to each source's target.
  ''' </summary>
  Private m_Text1ElementDataList As List(Of ElementDataSource)
  Private m_Text2ElementDataList As List(Of ElementDataSource)

  ''' <summary>
  ''' Cached geometry from CalculateRectangles, already shifted by the draw offset; the Pressed
  ''' variants are the same shapes moved right and down by the shadow width.
  ''' </summary>
  Private m_rectShadow As Rectangle
  Private m_rectBorder As Rectangle
  Private m_rectHighlight As Rectangle
  Private m_rectInterior As Rectangle

  Private m_rectBorderPressed As Rectangle
  Private m_rectHighlightPressed As Rectangle
  Private m_rectInteriorPressed As Rectangle

  ''' <summary>
  ''' Both offsets start at Int32.MinValue, so the first OnDrawBackground computes the rectangles.
  ''' </summary>
  Private m_prevOffsetX As Int32 = Int32.MinValue
  Private m_prevOffsetY As Int32 = Int32.MinValue

  ''' <summary>
  ''' Created by ApplyTheme from theme colors and disposed by FreeThemedResources; they are Nothing
  ''' until ApplyTheme has run.
  ''' </summary>
  Private m_brushBorder As SolidBrush
  Private m_brushShadow As SolidBrush
  Private m_brushFocus As SolidBrush
  Private m_brushHighlight As SolidBrush
  Private m_brushInterior As SolidBrush
  Private m_brushText1 As SolidBrush
  Private m_brushText2 As SolidBrush
  Private m_brushInteriorDisabled As SolidBrush
  Private m_brushTextDisabled As SolidBrush

  ''' <summary>
  ''' Fonts and icon come from the theme and are only dropped, never disposed, by
  ''' FreeThemedResources.
  ''' </summary>
  Private m_font1 As Font
  Private m_font2 As Font
  Private m_icon As Bitmap

  ''' <summary>
  ''' Corner size passed to every FillRoundedRectangle3D call, computed once at construction as 5
  ''' units through ScaleCoordinate.
  ''' </summary>
  Private m_corner As Int32
  ''' <summary>
  ''' m_rectNormal also serves as the cache key in OnDrawBackground, because it equals the offset
  ''' Bounds only while the cached geometry is current.
  ''' </summary>
  Private m_rectNormal As Rectangle
  Private m_rectPressed As Rectangle

#End Region

#Region " Public Properties "
#Region " IsPressed "
  Public Property IsPressed() As Boolean
    Get
      Return Me.m_isPressed
    End Get
    Set(ByVal Value As Boolean)
      Me.m_isPressed = Value
    End Set
  End Property
#End Region

#Region " FontSK "
  Public Property FontSK() As String
    Get
      Return Me.m_font1SK
    End Get
    Set(ByVal Value As String)
      Me.m_font1SK = Value
    End Set
  End Property
#End Region

#Region " Font2SK "
  Public Property Font2SK() As String
    Get
      Return Me.m_font2SK
    End Get
    Set(ByVal value As String)
      Me.m_font2SK = value
    End Set
  End Property
#End Region

#Region " IconSK "
  Public Property IconSK() As String
    Get
      Return Me.m_iconSK
    End Get
    Set(ByVal Value As String)
      Me.m_iconSK = Value
    End Set
  End Property
#End Region

#Region " TextRK "
  Public Property TextRK() As String
    Get
      Return Me.m_text1RK
    End Get
    Set(ByVal Value As String)
      Me.m_text1RK = Value
    End Set
  End Property
#End Region

#Region " Text2RK "
  Public Property Text2RK() As String
    Get
      Return Me.m_text2RK
    End Get
    Set(ByVal value As String)
      Me.m_text2RK = value
    End Set
  End Property
#End Region
#Region " IconAlign "
  Public Property IconAlign() As Alignment
    Get
      Return Me.m_iconAlign
    End Get
    Set(ByVal Value As Alignment)
      Me.m_iconAlign = Value
    End Set
  End Property
#End Region

#Region " TextAlign "
  Public Property TextAlign() As Alignment
    Get
      Return Me.m_text1Align
    End Get
    Set(ByVal Value As Alignment)
      Me.m_text1Align = Value
    End Set
  End Property
#End Region

#Region " Text2Align "
  Public Property Text2Align() As Alignment
    Get
      Return Me.m_text2Align
    End Get
    Set(ByVal Value As Alignment)
      Me.m_text2Align = Value
    End Set
  End Property
#End Region

#Region " TextElementDataList "
  Public Property TextElementDataList() As List(Of ElementDataSource)
    Get
      Return Me.m_Text1ElementDataList
    End Get
    Set(ByVal Value As List(Of ElementDataSource))
      Me.m_Text1ElementDataList = Value
    End Set
  End Property
#End Region

#Region " Text2ElementDataList "
  Public Property Text2ElementDataList() As List(Of ElementDataSource)
    Get
      Return Me.m_Text2ElementDataList
    End Get
    Set(ByVal value As List(Of ElementDataSource))
      Me.m_Text2ElementDataList = value
    End Set
  End Property
#End Region
#End Region

#Region " Public Methods "
#Region " New "
  ''' <summary>
  ''' The font and key defaults survive empty config strings in ApplyConfig: both fonts use the
  ''' theme key smallbold, and empty text and icon keys mean nothing is drawn for them until set.
  ''' The alignment defaults are replaced by ApplyConfig. The lists start empty rather than Nothing
  ''' so ApplyConfig can append to them.
  ''' </summary>
  Public Sub New()
    Me.IsSelectable = True
    Me.m_iconSK = String.Empty
    Me.m_text1RK = String.Empty
    Me.m_text2RK = String.Empty
    Me.m_font1SK = "smallbold"
    Me.m_font2SK = "smallbold"
    Me.m_iconAlign = Alignment.MidLeft
    Me.m_text1Align = Alignment.MidCenter
    Me.m_text2Align = Alignment.BottomCenter
    Me.m_Text1ElementDataList = New List(Of ElementDataSource)
    Me.m_Text2ElementDataList = New List(Of ElementDataSource)
    Me.m_corner = NorlanorDraw.ScaleCoordinate(5)
  End Sub
#End Region
#Region " Finalize "
  ''' <summary>
  ''' Finalizer path: runs cleanup with disposing False, so only the base class cleanup runs and the
  ''' brushes are left alone.
  ''' </summary>
  Protected Overrides Sub Finalize()
    Try
      Dispose(False)
    Catch ex As Exception
      Throw New Exception("Error in ButtonElement.Finalize - See Inner Exception for details.", ex)
    End Try
  End Sub
#End Region
#Region " Dispose "
  ''' <summary>
  ''' With disposing True the data source lists are dropped and the brushes disposed. The base
  ''' Dispose runs in Finally even if that step fails, and only the explicit path suppresses
  ''' finalization; on the finalizer path a failure is rethrown without wrapping.
  ''' </summary>
  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    Try
      If disposing Then
        m_Text1ElementDataList = Nothing
        m_Text2ElementDataList = Nothing
        FreeThemedResources()
      End If
    Catch ex As Exception
      If disposing Then
        Throw New Exception("Error in ButtonElement.Dispose - See Inner Exception for details.", ex)
      Else
        Throw ex
      End If
    Finally
      MyBase.Dispose(disposing)

      If disposing Then
        GC.SuppressFinalize(Me)
      End If
    End Try
  End Sub
#End Region

#Region " CalculateRectangles "
  ''' <summary>
  ''' Worked example at scale 1, with Bounds (10,20,100,40) and offset 0: normal (10,20,100,40),
  ''' pressed (13,23,97,37), interior (14,24,91,31), pressed interior (17,27,91,31).
  ''' OnDrawBackground recalculates when the offset or Bounds change, so these rectangles follow
  ''' the current Bounds.
  ''' </summary>
  Private Sub CalculateRectangles(ByVal offsetX As Int32, ByVal offsetY As Int32)
    ' Adding the offset to Bounds makes every cached rectangle absolute, which is why the cache
    ' must be rebuilt whenever the offset changes.
    Dim startX As Int32 = offsetX + Me.Bounds.X
    Dim startY As Int32 = offsetY + Me.Bounds.Y
    Dim width As Int32 = Me.Bounds.Width
    Dim height As Int32 = Me.Bounds.Height

    ' Edge widths in scaled units, which come to 3, 1 and 1 at scale 1.
    Dim shadowWidth As Int32 = NorlanorDraw.ScaleCoordinate(3)
    Dim borderWidth As Int32 = NorlanorDraw.ScaleCoordinate(1)
    Dim highlightWidth As Int32 = NorlanorDraw.ScaleCoordinate(1)

    ' The shadow is the button moved right and down by the shadow width and shrunk by the same
    ' amount, so its far edges stay on the Bounds edges.
    Me.m_rectShadow = New Rectangle(startX + shadowWidth, startY + shadowWidth, width - shadowWidth, height - shadowWidth)
    Me.m_rectHighlight = New Rectangle(startX, startY, width - shadowWidth - highlightWidth, height - shadowWidth - highlightWidth)
    Me.m_rectBorder = New Rectangle(startX + highlightWidth, startY + highlightWidth, width - shadowWidth - highlightWidth, height - shadowWidth - highlightWidth)
    Me.m_rectInterior = New Rectangle(m_rectBorder.X + borderWidth, m_rectBorder.Y + borderWidth, m_rectBorder.Width - (borderWidth * 2), m_rectBorder.Height - (borderWidth * 2))

    ' Pressed variants keep their size and move by the shadow width, so the face lands where the
    ' shadow was.
    Me.m_rectBorderPressed = New Rectangle(m_rectBorder.X + shadowWidth, m_rectBorder.Y + shadowWidth, m_rectBorder.Width, m_rectBorder.Height)
    Me.m_rectHighlightPressed = New Rectangle(m_rectHighlight.X + shadowWidth, m_rectHighlight.Y + shadowWidth, m_rectHighlight.Width, m_rectHighlight.Height)
    Me.m_rectInteriorPressed = New Rectangle(m_rectInterior.X + shadowWidth, m_rectInterior.Y + shadowWidth, m_rectInterior.Width, m_rectInterior.Height)


    Me.m_rectNormal = New Rectangle(startX, startY, width, height)
    ' m_rectPressed has the same position and size as m_rectShadow.
    Me.m_rectPressed = New Rectangle(startX + shadowWidth, startY + shadowWidth, width - shadowWidth, height - shadowWidth)
    ' Replaces the interior computed from the border above. The interior that OnDrawContent uses
    ' is inset 4 scaled units at top and left and loses the shadow width plus 6 scaled units in
    ' width and height. The pressed interior is then recomputed from it.
    Me.m_rectInterior = New Rectangle(m_rectNormal.X + NorlanorDraw.ScaleCoordinate(4), m_rectNormal.Y + NorlanorDraw.ScaleCoordinate(4), m_rectNormal.Width - shadowWidth - NorlanorDraw.ScaleCoordinate(6), m_rectNormal.Height - shadowWidth - NorlanorDraw.ScaleCoordinate(6))
    Me.m_rectInteriorPressed = New Rectangle(m_rectInterior.X + shadowWidth, m_rectInterior.Y + shadowWidth, m_rectInterior.Width, m_rectInterior.Height)

  End Sub
#End Region
#Region " OnDrawBackground "
  Protected Overrides Sub OnDrawBackground(ByVal gx As Graphics, ByVal offsetX As Int32, ByVal offsetY As Int32, ByVal dataSource As Object)

    ' Recomputes only when an offset differs from the last call or m_rectNormal no longer equals
    ' the offset Bounds, which catches moves and resizes. For example, with unchanged offsets a
    ' width change from 100 to 120 makes (10,20,100,40) differ from (10,20,120,40) and triggers a
    ' rebuild.
    If Not (offsetY.Equals(Me.m_prevOffsetY) AndAlso offsetX.Equals(Me.m_prevOffsetX) AndAlso Me.m_rectNormal.Equals(New Rectangle(offsetX + Me.Bounds.X, offsetY + Me.Bounds.Y, Me.Bounds.Width, Me.Bounds.Height))) Then
      CalculateRectangles(offsetX, offsetY)
      Me.m_prevOffsetX = offsetX
      Me.m_prevOffsetY = offsetY
    End If

    ' The pressed state takes precedence over selection and enabled state; it draws m_rectPressed
    ' and passes 0 where the other states pass 3 scaled units.
    If Me.m_isPressed Then
      NorlanorDraw.FillRoundedRectangle3D(gx, Me.m_rectPressed, m_corner, 0, Me.m_brushBorder, Me.m_brushInterior, Me.m_brushHighlight, Me.m_brushShadow)
    Else

      ' The unpressed states differ only in brushes: a selected button draws its border with the
      ' focus brush, a selectable one uses the normal border brush, and a non-selectable one keeps
      ' the normal border but fills with the disabled interior brush.
      If Me.IsSelected Then

        NorlanorDraw.FillRoundedRectangle3D(gx, Me.m_rectNormal, m_corner, NorlanorDraw.ScaleCoordinate(3), Me.m_brushFocus, Me.m_brushInterior, Me.m_brushHighlight, Me.m_brushShadow)

      ElseIf Me.IsSelectable Then

        NorlanorDraw.FillRoundedRectangle3D(gx, Me.m_rectNormal, m_corner, NorlanorDraw.ScaleCoordinate(3), Me.m_brushBorder, Me.m_brushInterior, Me.m_brushHighlight, Me.m_brushShadow)

      Else

        NorlanorDraw.FillRoundedRectangle3D(gx, Me.m_rectNormal, m_corner, NorlanorDraw.ScaleCoordinate(3), Me.m_brushBorder, Me.m_brushInteriorDisabled, Me.m_brushHighlight, Me.m_brushShadow)

      End If
    End If
  End Sub
#End Region
#Region " OnDrawBorder "
  Protected Overrides Sub OnDrawBorder(ByVal gx As Graphics, ByVal offsetX As Int32, ByVal offsetY As Int32)

    'NOTE: All Graphics code was consolidated within OnDrawBackground.

  End Sub
#End Region
#Region " OnDrawContent "
  Protected Overrides Sub OnDrawContent(ByVal gx As Graphics, ByVal offsetX As Int32, ByVal offsetY As Int32, ByVal dataSource As Object)

    ' Content follows the face, so a pressed button draws into the interior shifted by the shadow
    ' width.
    Dim interiorRect As Rectangle = If(Not Me.m_isPressed, Me.m_rectInterior, Me.m_rectInteriorPressed)

    ' Padding shrinks the area left for icon and text: Left and Top move the origin, and
    ' Horizontal and Vertical reduce the size.
    If m_padding IsNot Nothing Then
      interiorRect = New Rectangle(interiorRect.X + m_padding.Left, _
                                 interiorRect.Y + m_padding.Top, _
                                 interiorRect.Width - m_padding.Horizontal, _
                                 interiorRect.Height - m_padding.Vertical)
    End If


    'Draw the icon
    If m_icon IsNot Nothing Then
      ' The icon is placed inside the padded interior according to its alignment, and the theme's
      ' transparent color is passed along with it.
      NorlanorDraw.DrawImageAligned(m_icon, _
                                Me.m_iconAlign, _
                                interiorRect, _
                                gx, _
                                ThemeManager.CurrentTheme.GetColor("transparent"))

      ' Reserves the icon's space so the text does not draw over it. With interior (14,24,91,31)
      ' and a 16 pixel wide icon at MidLeft, the text area becomes (30,24,75,31). Right alignments
      ' only narrow the area, TopCenter moves its top down and BottomCenter shortens it. MidCenter
      ' and any other alignment leave the area unchanged, so the text shares the icon's space.
      Select Case Me.m_iconAlign
        Case Alignment.TopLeft, Alignment.MidLeft, Alignment.BottomLeft
          interiorRect.X += m_icon.Width
          interiorRect.Width -= m_icon.Width
        Case Alignment.TopCenter
          interiorRect.Y += m_icon.Height
          interiorRect.Height -= m_icon.Height
        Case Alignment.TopRight, Alignment.MidRight, Alignment.BottomRight
          interiorRect.Width -= m_icon.Width
        Case Alignment.BottomCenter
          interiorRect.Height -= m_icon.Height
      End Select
    End If

    ' Both text lines use the same area and are kept apart only by their alignments, which are
    ' MidCenter and BottomCenter by default. A non-selectable button draws either line with the
    ' disabled text brush.
    If Not String.IsNullOrEmpty(m_text1RK) Then
      If Me.IsSelectable() = True Then
        NorlanorDraw.DrawStringAligned(GetDisplayText(m_text1RK, m_Text1ElementDataList, dataSource), m_font1, Me.m_brushText1, Me.m_text1Align, interiorRect, gx, True)
      Else
        NorlanorDraw.DrawStringAligned(GetDisplayText(m_text1RK, m_Text1ElementDataList, dataSource), m_font1, Me.m_brushTextDisabled, Me.m_text1Align, interiorRect, gx, True)
      End If
    End If

    If Not String.IsNullOrEmpty(m_text2RK) Then
      If Me.IsSelectable() = True Then
        NorlanorDraw.DrawStringAligned(GetDisplayText(m_text2RK, m_Text2ElementDataList, dataSource), m_font2, Me.m_brushText2, Me.m_text2Align, interiorRect, gx, True)
      Else
        NorlanorDraw.DrawStringAligned(GetDisplayText(m_text2RK, m_Text2ElementDataList, dataSource), m_font2, Me.m_brushTextDisabled, Me.m_text2Align, interiorRect, gx, True)
      End If
    End If

  End Sub

  ''' <summary>
  ''' Without data sources the resource text is returned as is, with no String.Format call, so any
  ''' braces in it are printed literally.
  ''' </summary>
  Private Shared Function GetDisplayText(ByVal textRK As String, ByVal elementDataList As List(Of ElementDataSource), ByVal dataSource As Object) As String

    Dim displayText As String = CultureManager.GetString(textRK)

    If elementDataList Is Nothing OrElse elementDataList.Count = 0 Then
      Return displayText
    End If

    Return GenerateFormattedText(elementDataList, dataSource, displayText)

  End Function

  ''' <summary>
  ''' Builds one substitution value per data source, each read from dataSource through the property
  ''' that source names, then formats the text with them. elementDataList must not be Nothing,
  ''' because its Count is read first.
  ''' </summary>
  Friend Shared Function GenerateFormattedText(ByVal elementDataList As List(Of ElementDataSource), ByVal dataSource As Object, ByVal format As String) As String

    ' A Visual Basic array bound is the upper index, so this array holds Count + 1 slots; the last
    ' one stays Nothing and only matters if the format refers to it.
    Dim substitutionValues(elementDataList.Count) As Object

    Dim i As Int32 = 0
    Dim hasValues As Boolean = False
    For i = 0 To elementDataList.Count - 1
      Dim elementData As ElementDataSource = elementDataList(i)
      ' Nothing is turned into an empty string so that the ToString calls below and the valid
      ' value lookup always receive a value.
      Dim bindingValue As Object = Util.PropertyUtil.GetPropertyValue(dataSource, elementData.PropertyName)

      ' just to be safe, if bindingValue is Nothing, change it to string.Empty
      If bindingValue Is Nothing Then
        bindingValue = String.Empty
      End If

      If Not String.IsNullOrEmpty(elementData.ValidValueKey) Then
        'The bindingValue will be a Code (it should only be "Code")
        'so get the corresponding ValidValue object and use it's "DisplayText"
        Dim matchedValue As ValidValue = ValidValueManager.GetValidValue(elementData.ValidValueKey, bindingValue.ToString)

        ' When no valid value matches the code, the slot stays Nothing and String.Format renders
        ' that placeholder as empty text.
        If matchedValue IsNot Nothing Then
          substitutionValues(i) = matchedValue.GetFormattedDisplayText(elementData.FormatStringRK)
        End If

      Else
        ' Without a format key, the value's own ToString is used.
        If String.IsNullOrEmpty(elementData.FormatStringRK) Then
          substitutionValues(i) = bindingValue.ToString
        Else
          ' The resource text for FormatStringRK is used as the format string, with the
          ' bound value as {0}.
          substitutionValues(i) = String.Format(CultureManager.GetString(elementData.FormatStringRK), bindingValue)
        End If

      End If

      ' hasValues records whether any slot was filled; an empty string that came from a Nothing
      ' binding still counts.
      If substitutionValues(i) IsNot Nothing Then
        hasValues = True
      End If

    Next

    ' An empty resource text gives an empty result even when values were found.
    If String.IsNullOrEmpty(format) Then
      Return String.Empty
    End If

    ' If every slot stayed Nothing, the text is returned unformatted, so a placeholder such as {0}
    ' stays visible exactly as written.
    If Not hasValues Then
      Return format
    End If

    ' For example, format "Qty {0} of {1}" with values 3 and 10 gives "Qty 3 of 10"; a placeholder
    ' index beyond the slot array makes String.Format throw FormatException.
    Return String.Format(format, substitutionValues)

  End Function

#End Region

  ''' <summary>
  ''' Must run before drawing, because the brushes both draw methods use exist only after it;
  ''' calling it again rebuilds everything from the current theme.
  ''' </summary>
  Public Overrides Sub ApplyTheme()
    MyBase.ApplyTheme()

    ' The old brushes are disposed first, so re-theming does not leave the previous set
    ' undisposed.
    Me.FreeThemedResources()

    Me.m_font1 = ThemeManager.CurrentTheme.GetFont(Me.m_font1SK)
    Me.m_font2 = ThemeManager.CurrentTheme.GetFont(Me.m_font2SK)

    ' With no icon key, m_icon stays Nothing because FreeThemedResources has just cleared it, and
    ' OnDrawContent then skips the icon.
    If Not String.IsNullOrEmpty(Me.m_iconSK) Then
      Me.m_icon = ThemeManager.CurrentTheme.GetImage(Me.m_iconSK)
    End If

    ' Each brush maps to one theme color key; button.back.disabled and button.text.disabled serve
    ' the non-selectable state.
    m_brushBorder = New SolidBrush(ThemeManager.CurrentTheme.GetColor("button.border"))
    m_brushShadow = New SolidBrush(ThemeManager.CurrentTheme.GetColor("shadow"))
    m_brushFocus = New SolidBrush(ThemeManager.CurrentTheme.GetColor("focus"))
    m_brushHighlight = New SolidBrush(ThemeManager.CurrentTheme.GetColor("highlight"))
    m_brushInterior = New SolidBrush(ThemeManager.CurrentTheme.GetColor("button.back"))
    Me.m_brushInteriorDisabled = New SolidBrush(ThemeManager.CurrentTheme.GetColor("button.back.disabled"))
    m_brushText1 = New SolidBrush(ThemeManager.CurrentTheme.GetColor("button.text1"))
    Me.m_brushText2 = New SolidBrush(ThemeManager.CurrentTheme.GetColor("button.text2"))
    Me.m_brushTextDisabled = New SolidBrush(ThemeManager.CurrentTheme.GetColor("button.text.disabled"))

  End Sub
#End Region

#Region " Private Methods "
  ''' <summary>
  ''' Each brush is disposed and then set to Nothing, so calling this again, as Dispose does after
  ''' ApplyTheme, never disposes a brush twice.
  ''' </summary>
  Private Sub FreeThemedResources()
    Me.m_font1 = Nothing
    Me.m_font2 = Nothing
    Me.m_icon = Nothing

    If Not Me.m_brushFocus Is Nothing Then
      Me.m_brushFocus.Dispose()
      Me.m_brushFocus = Nothing
    End If
    If Not Me.m_brushHighlight Is Nothing Then
      Me.m_brushHighlight.Dispose()
      Me.m_brushHighlight = Nothing
    End If
    If Not Me.m_brushInterior Is Nothing Then
      Me.m_brushInterior.Dispose()
      Me.m_brushInterior = Nothing
    End If
    If Not Me.m_brushShadow Is Nothing Then
      Me.m_brushShadow.Dispose()
      Me.m_brushShadow = Nothing
    End If
    If Not Me.m_brushBorder Is Nothing Then
      Me.m_brushBorder.Dispose()
      Me.m_brushBorder = Nothing
    End If

    If Not Me.m_brushText1 Is Nothing Then
      Me.m_brushText1.Dispose()
      Me.m_brushText1 = Nothing
    End If

    If Not Me.m_brushText2 Is Nothing Then
      Me.m_brushText2.Dispose()
      Me.m_brushText2 = Nothing
    End If

    If Not Me.m_brushInteriorDisabled Is Nothing Then
      Me.m_brushInteriorDisabled.Dispose()
      Me.m_brushInteriorDisabled = Nothing
    End If

    If Not Me.m_brushTextDisabled Is Nothing Then
      Me.m_brushTextDisabled.Dispose()
      Me.m_brushTextDisabled = Nothing
    End If

  End Sub
#End Region

#Region " ApplyConfig "
  ''' <summary>
  ''' Font and icon keys set here take effect only at the next ApplyTheme, which is where fonts and
  ''' the icon are loaded.
  ''' </summary>
  Friend Overloads Sub ApplyConfig(ByVal config As Norlanor.Forms.Config.cButtonElement)
    MyBase.ApplyConfig(config)

    ' Empty config strings keep the current values, which on a fresh button are the constructor
    ' defaults.
    If Not String.IsNullOrEmpty(config.FontSK) Then
      Me.FontSK = config.FontSK
    End If

    If Not String.IsNullOrEmpty(config.Font2SK) Then
      Me.Font2SK = config.Font2SK
    End If

    If Not String.IsNullOrEmpty(config.TextRK) Then
      Me.TextRK = config.TextRK
    End If

    If Not String.IsNullOrEmpty(config.Text2RK) Then
      Me.Text2RK = config.Text2RK
    End If

    If Not String.IsNullOrEmpty(config.IconSK) Then
      Me.IconSK = config.IconSK
    End If

    ' Alignments are always taken from the config, replacing the constructor defaults.
    Me.IconAlign = CType(config.IconAlign, Alignment)
    Me.TextAlign = CType(config.TextAlign, Alignment)
    Me.Text2Align = CType(config.Text2Align, Alignment)

    ' Data sources are appended rather than replaced, so applying a config twice duplicates them
    ' in the lists.
    If config.ElementDataSources IsNot Nothing Then
      Dim i As Int32

      For i = 0 To config.ElementDataSources.ElementDataSourceList.Count - 1

        Dim elementData As New ElementDataSource

        elementData.ApplyConfig(config.ElementDataSources.ElementDataSourceList(i))

        ' Target decides which text a data source fills and is compared without regard to case; a
        ' target other than text or text2 is dropped.
        If elementData.Target.Equals("text", StringComparison.InvariantCultureIgnoreCase) Then
          m_Text1ElementDataList.Add(elementData)
        Else
          If elementData.Target.Equals("text2", StringComparison.InvariantCultureIgnoreCase) Then
            m_Text2ElementDataList.Add(elementData)
          End If
        End If

      Next
    End If

  End Sub
#End Region

End Class

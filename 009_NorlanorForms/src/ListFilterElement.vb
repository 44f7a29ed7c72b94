' Text element that shows the caption of the selected filter set, drawn in the theme's edit
' colours with a filter icon at its top-right corner sized to the element's height. ApplyConfig
' fills the filter set collection from configuration. CurrentFilterIndex picks one set from that
' collection, and GetTextFromData returns that set's text, or an empty string while the index is
' -1.
Imports System.Drawing
Imports Norlanor

Public Class ListFilterElement
  Inherits TextElementBase

  Private m_FilterSets As FilterSetCollection
  Private m_CurrentFilterIndex As Integer

  Public Property CurrentFilterIndex() As Integer
    Get
      Return m_CurrentFilterIndex
    End Get
    Set(ByVal value As Integer)
      ' Any index outside 0 to Count-1 is stored as -1, meaning no filter. With three sets, both 3
      ' and -2 become -1.
      If value < 0 Or value >= m_FilterSets.Count Then
        m_CurrentFilterIndex = -1
      Else
        m_CurrentFilterIndex = value
      End If
    End Set
  End Property

  Public ReadOnly Property FilterSets() As FilterSetCollection
    Get
      Return m_FilterSets
    End Get
  End Property

  Public Sub New()
    m_FilterSets = New FilterSetCollection
    m_CurrentFilterIndex = -1
  End Sub

  Friend Overrides Function GetTextFromData(ByVal dataSource As Object) As String
    If m_CurrentFilterIndex >= 0 Then
      Return m_FilterSets.Item(m_CurrentFilterIndex).Text
    Else
      Return String.Empty
    End If
  End Function


  Protected Overrides Sub OnPreDraw(ByVal gx As Graphics, ByVal offsetX As Integer, ByVal offsetY As Integer, ByVal dataSource As Object)
    MyBase.OnPreDraw(gx, offsetX, offsetY, dataSource)
    ' These brushes are shared by all elements, so their colours are set on every pre-draw before
    ' this element paints.
    UIElementBase.s_backBrush.Color = ThemeManager.CurrentTheme.GetColor("edit.back")
    TextElementBase.s_foreBrush.Color = ThemeManager.CurrentTheme.GetColor("edit.text")
  End Sub

  Protected Overrides Sub OnDrawContent(ByVal gx As Graphics, ByVal offsetX As Integer, ByVal offsetY As Integer, ByVal dataSource As Object)

    Dim iconFilter As Bitmap = Nothing

    Dim h As Integer = Me.Bounds.Height

    If iconFilter Is Nothing Then
      ' The icon size follows the element height. A height of 40 is below 50 but at least 34, so
      ' the 32-pixel icon is used.
      If (h >= 50) Then
        iconFilter = My.Resources.Resources.filter_48
      ElseIf (h >= 34) Then
        iconFilter = My.Resources.Resources.filter_32
      ElseIf (h >= 22) Then
        iconFilter = My.Resources.Resources.filter_24
      Else
        iconFilter = My.Resources.Resources.filter_16
      End If

      NorlanorDraw.DrawImageAligned(iconFilter, Alignment.TopRight, New Rectangle(Bounds.X + offsetX, Bounds.Y + offsetY + NorlanorDraw.ScaleCoordinate(2), Bounds.Width - NorlanorDraw.ScaleCoordinate(3), Bounds.Height - NorlanorDraw.ScaleCoordinate(3)), gx, ThemeManager.CurrentTheme.GetColor("transparent"))
      ' Right padding is set before the base class draws the text, which keeps the text clear of
      ' the icon.
      Me.Padding.Right = iconFilter.Width - 4
      iconFilter.Dispose()
    End If

    MyBase.OnDrawContent(gx, offsetX, offsetY, dataSource)

  End Sub


  Friend Sub ApplyConfig(ByVal config As Config.cListFilterElement)
    MyBase.ApplyConfig(config)


    ' Filter sets are appended to the existing collection. Nothing is cleared first, and
    ' CurrentFilterIndex is left unchanged.
    For Each filterSetConfig As Config.cFilterSet In config.FilterSets.FilterSetList
      'Add filter sets
      Dim filterSet As New FilterSet
      filterSet.TextRK = filterSetConfig.TextRK
      For Each conditionConfig As Config.cCondition In filterSetConfig.FilterConditions.ConditionList
        Dim filterCondition As New Condition
        filterCondition.ApplyConfig(conditionConfig)
        filterSet.Filters.Add(filterCondition)
      Next
      m_FilterSets.Add(filterSet)
    Next

  End Sub
End Class

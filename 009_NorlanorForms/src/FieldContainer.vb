Imports System.Collections.Generic
Imports System.Drawing
Imports System.Data

''' <summary>
''' Bounds-defining container to contain one of more UIElementBase's
''' </summary>
Public Class FieldContainer

#Region " Properties "

    ''' <summary>
    ''' FromTemplate stores the template reference, and Render and RenderPanelOptimized set
    ''' IsSelected on its Fields. Drawing depends on that per-element state being set for this
    ''' container on every pass.
    ''' </summary>
    Private m_template As FieldContainerTemplate

    Private m_bounds As Rectangle

    ''' <summary>
    ''' container position and size
    ''' </summary>
    Public Property Bounds() As Rectangle
        Get
            Return m_bounds
        End Get
        Set(ByVal value As Rectangle)
            m_bounds = value
        End Set
    End Property


    ''' <summary>
    ''' Enables nagivation by Field. Value of -1 denotes that group/field is not assigned to a DataRow.
    ''' </summary>
    Private m_dataSourceIndex As Integer

    ''' <summary>
    ''' The constructor is private, so instances come only from FromTemplate.
    ''' </summary>
    Private Sub New()
        m_selectableElementIndexes = New List(Of Integer)
    End Sub

    Public ReadOnly Property Template() As FieldContainerTemplate
        Get
            Return m_template
        End Get
    End Property

    ''' <summary>
    ''' Top and Left change m_bounds in place. Rectangle is a value type, so changing a copy
    ''' returned by Bounds would have no effect.
    ''' </summary>
    Public Property Top() As Integer
        Get
            Return m_bounds.Y
        End Get
        Set(ByVal value As Integer)
            m_bounds.Y = value
        End Set
    End Property

    Public Property Left() As Integer
        Get
            Return m_bounds.X
        End Get
        Set(ByVal value As Integer)
            m_bounds.X = value
        End Set
    End Property

    Public Property DataSourceIndex() As Integer
        Get
            Return m_dataSourceIndex
        End Get
        Set(ByVal value As Integer)
            m_dataSourceIndex = value
        End Set
    End Property

    Private m_dataGroupIndex As Integer


    ''' <summary>
    ''' container and expander button are allowing hide/expand at group (1 or more containers) level
    ''' generally we'll have 1 container per group, but multiple containers per group is allowed.  
    ''' Expansion will be handled for FieldContainers, vs. just the ExpanderElement
    ''' </summary>
    Public Property DataGroupIndex() As Integer
        Get
            Return m_dataGroupIndex
        End Get
        Set(ByVal value As Integer)
            m_dataGroupIndex = value
        End Set
    End Property

    Public Property IsGroupExpanded() As Boolean
        Get
            Return m_isGroupExpanded
        End Get
        Set(ByVal value As Boolean)
            m_isGroupExpanded = value
        End Set
    End Property
    Private m_isGroupExpanded As Boolean

    Private m_selectableElementIndexes As List(Of Integer)

#End Region

#Region " Methods "

    ''' <summary>
    ''' Provides the index into the FieldContainerTemplate.Fields array for the selectable field at the location
    ''' </summary>
    ''' <param name="x">x location, within the full row coordinates</param>
    ''' <param name="y">y location, within the full row coordinates</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetFieldIndexByPoint(ByVal x As Integer, ByVal y As Integer) As Integer
        ' The point is converted to container-relative coordinates. Example: with Bounds at
        ' (0,40), the point (10,55) becomes (10,15).
        Dim relX, relY As Integer

        ' relative location within this field
        relX = x - Me.Bounds.X
        relY = y - Me.Bounds.Y

        ' A template without fields gives the same -1 as a miss.
        If Me.Template.Fields Is Nothing Then Return -1

        ' find the element that contains the point
        For fieldIndex As Integer = Me.Template.Fields.Count - 1 To 0 Step -1
            If Me.Template.Fields(fieldIndex).Bounds.Contains(relX, relY) _
            AndAlso Me.Template.Fields(fieldIndex).IsSelectable Then

                Return fieldIndex
            End If

        Next

        Return -1

    End Function

    Public Function IsFieldSelectable(ByVal fieldIndex As Integer) As Boolean

        If fieldIndex >= 0 And fieldIndex < m_template.Fields.Count Then

            Return m_template.Fields(fieldIndex).CheckSecondarySelectability(DataObject)

        End If

        Return False

    End Function

    ''' <summary>
    ''' Only a DataElement can be editable, and only when IsEditable is set and its
    ''' EditConditions pass for the current data object. Out-of-range indexes give False.
    ''' </summary>
    Public Function IsFieldEditable(ByVal fieldIndex As Integer) As Boolean

        Dim isEditable As Boolean = False
        If fieldIndex >= 0 And fieldIndex < m_template.Fields.Count Then
            If TypeOf m_template.Fields(fieldIndex) Is DataElement Then
                Dim element As DataElement = CType(m_template.Fields(fieldIndex), DataElement)
                If element.IsEditable Then
                    If element.EditConditions.EvaluateByLogicalOperator(Me.m_dataObject) Then
                        'all conditions were met, the edit may occur
                        isEditable = True
                    End If
                End If
            End If
        End If

        Return isEditable

    End Function

    ''' <summary>
    ''' Passing -1 starts the scan at field 0. The result is -1 when no later field is
    ''' selectable. Example: from 2, with field 3 not selectable and field 4 selectable, the
    ''' result is 4.
    ''' </summary>
    Public Function GetNextSelectableFieldIndex(ByVal currentFieldIndex As Integer) As Integer

        Dim nextFieldIndex As Integer = currentFieldIndex + 1
        Dim max As Integer = m_template.Fields.Count - 1

        For nextFieldIndex = nextFieldIndex To max
            If m_template.Fields(nextFieldIndex).CheckSecondarySelectability(Me.DataObject) = True Then
                Return nextFieldIndex
            End If
        Next

        Return -1

    End Function

    ''' <summary>
    ''' Passing Fields.Count starts the scan at the last field. From 0, the result is always -1.
    ''' </summary>
    Public Function GetPrevSelectableFieldIndex(ByVal currentFieldIndex As Integer) As Integer

        Dim prevFieldIndex As Integer = currentFieldIndex - 1

        For prevFieldIndex = prevFieldIndex To 0 Step -1
            If m_template.Fields(prevFieldIndex).CheckSecondarySelectability(Me.DataObject) = True Then
                Return prevFieldIndex
            End If
        Next

        Return -1

    End Function

    ''' <summary>
    ''' Returns -1 when the template has no fields or none is selectable for the current data.
    ''' </summary>
    Public Function GetFirstAvailableFieldIndex() As Integer

        Dim firstFieldIndex As Integer = 0
        Dim max As Integer = m_template.Fields.Count - 1

        For firstFieldIndex = firstFieldIndex To max
            If m_template.Fields(firstFieldIndex).CheckSecondarySelectability(Me.DataObject) = True Then
                Return firstFieldIndex
            End If
        Next

        Return -1

    End Function

    ''' <summary>
    ''' Returns -1 when the template has no fields or none is selectable for the current data.
    ''' </summary>
    Public Function GetLastAvailableFieldIndex() As Integer

        Dim lastFieldIndex As Integer = m_template.Fields.Count - 1

        For lastFieldIndex = lastFieldIndex To 0 Step -1
            If m_template.Fields(lastFieldIndex).CheckSecondarySelectability(Me.DataObject) = True Then
                Return lastFieldIndex
            End If
        Next

        Return -1

    End Function


    Public Sub Render(ByVal gx As Graphics, ByVal offsetX As Integer, ByVal offsetY As Integer, _
                      ByVal highlight As Boolean, _
                      ByVal focused As Boolean, _
                      ByVal selectedFieldIndex As Integer)

        ' The offsets place the container on the drawing surface, for example for scrolling.
        Dim x As Integer = Me.m_bounds.X + offsetX
        Dim y As Integer = Me.m_bounds.Y + offsetY

        ' Draw the container background 
        If m_template.AreaType <> AreaType.DataRow OrElse Not highlight Then
            gx.FillRectangle(m_template.BackBrush, x, y, Me.m_bounds.Width, Me.m_bounds.Height)
        Else
            gx.FillRectangle(m_template.BackSelectedBrush, x, y, Me.m_bounds.Width, Me.m_bounds.Height)
        End If

        ' Draw the container focus outline
        If highlight AndAlso focused Then

            ' outline the container only for a data row without a selected field, or for a group header
            If Not ((m_template.AreaType <> AreaType.DataRow OrElse selectedFieldIndex >= 0) AndAlso Not m_template.AreaType = AreaType.GroupHeader) Then

                ' These are two nested outlines, inset by 1 and 2 scaled units. DrawRectangle
                ' covers width+1 pixels, so at scale 1 and a width of 100, the first outline
                ' spans x+1 to x+98 and leaves one pixel free on each side.
                gx.DrawRectangle(m_template.FocusPen, x + NorlanorDraw.ScaleCoordinate(1), y + NorlanorDraw.ScaleCoordinate(1), Me.m_bounds.Width - NorlanorDraw.ScaleCoordinate(3), Me.m_bounds.Height - NorlanorDraw.ScaleCoordinate(3))
                gx.DrawRectangle(m_template.FocusPen, x + NorlanorDraw.ScaleCoordinate(2), y + NorlanorDraw.ScaleCoordinate(2), Me.m_bounds.Width - NorlanorDraw.ScaleCoordinate(5), Me.m_bounds.Height - NorlanorDraw.ScaleCoordinate(5))

            End If

        End If


        'draw the field elements
        For fieldIndex As Integer = 0 To m_template.Fields.Count - 1

            Dim element As UIElementBase = m_template.Fields(fieldIndex)

            ' reset
            element.IsSelected = False

            ' update selection
            If highlight AndAlso focused AndAlso fieldIndex = selectedFieldIndex Then
                element.IsSelected = True
            End If

            If m_template.AreaType = AreaType.GroupHeader Then
                ' update the expander icon
                For Each element2 As UIElementBase In m_template.Fields
                    ' Expander icons are set to this container's expansion state before
                    ' drawing, so each group shows its own state.
                    If TypeOf element2 Is ListExpanderElement Then
                        CType(element2, ListExpanderElement).IsExpanded = Me.m_isGroupExpanded
                    End If
                Next
            End If

            ' render the element
            element.DrawElement(gx, x, y, Me.m_dataObject)

        Next

        ' Draw the container outline
        If m_template.AreaType = AreaType.Header Or m_template.AreaType = AreaType.Footer Then
            Dim pen As New Pen(Color.Black)
            ' The outline uses width-1 and height-1 so the one-pixel border stays inside the
            ' bounds.
            gx.DrawRectangle(pen, x, y, Me.m_bounds.Width - 1, Me.m_bounds.Height - 1)
            pen.Dispose()
        End If


    End Sub

    ''' <summary>
    ''' Render only the elements that intersect with the clip rectangle
    ''' </summary>
    ''' <param name="gx"></param>
    ''' <param name="offsetX"></param>
    ''' <param name="offsetY"></param>
    ''' <param name="visibleRectangle"></param>
    ''' <remarks>Does not render the background, focused outline, or container outline</remarks>
    Public Sub RenderPanelOptimized(ByVal gx As Graphics, ByVal offsetX As Integer, ByVal offsetY As Integer, _
                          ByVal focused As Boolean, _
                          ByVal selectedFieldIndex As Integer, _
                          ByVal visibleRectangle As Rectangle)

        ' visibleRectangle is tested against element.Bounds without offsets, so it must be
        ' given in the same container-relative coordinates.
        Dim x As Integer = Me.m_bounds.X + offsetX
        Dim y As Integer = Me.m_bounds.Y + offsetY

        ' draw the field elements
        For fieldIndex As Integer = 0 To m_template.Fields.Count - 1
            Dim element As UIElementBase = m_template.Fields(fieldIndex)

            ' see if the element is in the rectangle
            If Not visibleRectangle.IntersectsWith(element.Bounds) Then Continue For

            ' Unlike Render, this ignores highlight. Elements skipped by the visibility test
            ' keep their previous IsSelected.
            element.IsSelected = focused AndAlso fieldIndex = selectedFieldIndex

            ' render the element
            element.DrawElement(gx, x, y, Me.m_dataObject)
        Next

    End Sub
#End Region

#Region " Shared Methods "

    ''' <summary>
    ''' Bounds start at (0,0) with the template's size. The caller positions the container
    ''' through Top and Left.
    ''' </summary>
    Public Shared Function FromTemplate(ByVal template As FieldContainerTemplate) As FieldContainer

        Dim res As New FieldContainer

        res.m_template = template
        res.m_bounds = New Rectangle(0, 0, template.Width, template.Height)

        Return res

    End Function

#End Region


    Private m_dataObject As Object
    ''' <summary>
    ''' This row data is passed to every element draw and to the selectability and edit checks.
    ''' </summary>
    Public Property DataObject() As Object
        Get
            Return m_dataObject
        End Get
        Set(ByVal value As Object)
            m_dataObject = value
        End Set
    End Property

End Class

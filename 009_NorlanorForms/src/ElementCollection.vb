Option Strict On : Option Explicit On

Imports System.Drawing
Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.Collections

''' <summary>
''' Typed list of UIElementBase. It tracks MaxBottom and MaxRight, the largest Bottom and Right
''' among its elements, and raises ListChanged after every clear, insert, remove or set.
''' </summary>
Public Class ElementCollection : Inherits CollectionBase

#Region " Events "
    Public Event ListChanged(ByVal sender As Object, ByVal e As EventArgs)
#End Region

#Region " Properties "
    Private m_maxBottom As Integer
    ''' <summary>This is the lowest pixel occupied by any element.</summary>
    ''' <remarks>This is used in AutoShowVScrollBar to know if the 
    ''' 	VScrollBar should be shown or not.  It is the responsibility
    '''		of the container to update the MaxBottom value if one of the
    '''		children is moved or resized, but not if it is removed.
    ''' </remarks>
    Friend ReadOnly Property MaxBottom() As Integer
        Get
            Return m_maxBottom
        End Get
    End Property

    Private m_maxRight As Integer
    ''' <summary>This is the rightmost pixel occupied by any element.</summary>
    ''' <remarks>It is the responsibility
    '''		of the container to update the MaxRight value if one of the
    '''		children is moved or resized, but not if it is removed.
    ''' </remarks>
    Friend ReadOnly Property MaxRight() As Integer
        Get
            Return m_maxRight
        End Get
    End Property

#End Region

#Region " Index Accessor "
    Default Public Property Item(ByVal index As Integer) As UIElementBase
        Get
            Return CType(MyBase.List(index), UIElementBase)
        End Get
        Set(ByVal Value As UIElementBase)
            MyBase.List(index) = Value
        End Set
    End Property
#End Region

#Region " Method Wrappers "

    Public Function Add(ByVal value As UIElementBase) As Integer
        Return MyBase.List.Add(value)
        ' Note: MaxBottom is updated on OnInsertComplete
    End Function

    Public Function IndexOf(ByVal value As UIElementBase) As Integer
        Return MyBase.List.IndexOf(value)
    End Function

    Public Sub Insert(ByVal index As Integer, ByVal value As UIElementBase)
        MyBase.List.Insert(index, value)
        ' Note: MaxBottom is updated on OnInsertComplete
    End Sub

    Public Sub Remove(ByVal value As UIElementBase)
        MyBase.List.Remove(value)
        ' Note: MaxBottom is updated on OnRemoveComplete
    End Sub

    Public Function Contains(ByVal value As UIElementBase) As Boolean
        ' If value is not of type UIElementBase, this
        ' returns False.
        Return MyBase.List.Contains(value)
    End Function

#End Region

#Region " Overrides Onxxx Methods "

    ' Responsible for updating the MaxBottom and MaxRight properties.

    Protected Overrides Sub OnClearComplete()
        m_maxBottom = 0
        m_maxRight = 0
        MyBase.OnClearComplete()
        RaiseEvent ListChanged(Me, New System.EventArgs())
    End Sub

    ''' <summary>
    ''' An insert can only raise the maxima, so only the new element is compared. With a max of 120
    ''' and a new bottom of 150, the max becomes 150.
    ''' </summary>
    Protected Overrides Sub OnInsertComplete(ByVal index As Integer, ByVal value As Object)
        RaiseMaxima(CType(value, UIElementBase))

        MyBase.OnInsertComplete(index, value)
        RaiseEvent ListChanged(Me, New System.EventArgs())
    End Sub

    ''' <summary>
    ''' Raises the maxima to the element's bottom and right where they are beyond them.
    ''' </summary>
    Private Sub RaiseMaxima(ByVal newElem As UIElementBase)
        If newElem.Bounds.Bottom > m_maxBottom Then
            m_maxBottom = newElem.Bounds.Bottom
        End If

        If newElem.Bounds.Right > m_maxRight Then
            m_maxRight = newElem.Bounds.Right
        End If
    End Sub

    Protected Overrides Sub OnRemoveComplete(ByVal index As Integer, ByVal value As Object)
        Dim removedElem As UIElementBase = CType(value, UIElementBase)

        ' A full rescan runs only when the removed element sat at a maximum. If another element
        ' shares that value, the rescan keeps it.
        If removedElem.Bounds.Bottom = m_maxBottom Then
            ResetMaxBottom()
        End If

        If removedElem.Bounds.Right = m_maxRight Then
            ResetMaxRight()
        End If

        MyBase.OnRemoveComplete(index, value)
        RaiseEvent ListChanged(Me, New System.EventArgs())
    End Sub

    Protected Overrides Sub OnSetComplete(ByVal index As Integer, _
     ByVal oldValue As Object, ByVal newValue As Object)

        ' The rescan runs after the replacement is in the list, so it includes the new element.
        Dim removedElem As UIElementBase = CType(oldValue, UIElementBase)

        If removedElem.Bounds.Bottom = m_maxBottom Then
            ResetMaxBottom()
        End If

        If removedElem.Bounds.Right = m_maxRight Then
            ResetMaxRight()
        End If

        RaiseMaxima(CType(newValue, UIElementBase))

        MyBase.OnSetComplete(index, oldValue, newValue)

        ' Then Raise a ListChanged event.
        RaiseEvent ListChanged(Me, New System.EventArgs())
    End Sub

#End Region

#Region " Other Public Methods "
    ''' <summary>
    ''' Every bound changes here, so both maxima are rescanned afterwards rather than adjusted.
    ''' </summary>
    Public Sub ScaleElements()
        Dim element As UIElementBase
        Try
            For Each element In Me
                ' Bounds is a property, so Visual Basic writes the scaled rectangle back through
                ' its setter after this ByRef call.
                ScaleRectangle(element.Bounds)
                ScalePadding(element.Padding)
            Next
        Finally
        End Try
        ' Max bottom and max right values will be outdated.
        ResetMaxBottom()
        ResetMaxRight()
    End Sub

    Private Shared Sub ScaleRectangle(ByRef r As Rectangle)
        r = NorlanorDraw.ScaleRectangle(r)
    End Sub

    Private Shared Sub ScalePadding(ByRef p As Padding)
        ' An element without Padding gets only its bounds scaled.
        If p Is Nothing Then Return
        p.Left = NorlanorDraw.ScaleCoordinate(p.Left)
        p.Top = NorlanorDraw.ScaleCoordinate(p.Top)
        p.Right = NorlanorDraw.ScaleCoordinate(p.Right)
        p.Bottom = NorlanorDraw.ScaleCoordinate(p.Bottom)
    End Sub

    ' This should be called after a child of this object has been 
    ' resized vertically.
    Private Sub ResetMaxBottom()
        Dim cItm As UIElementBase
        m_maxBottom = 0
        Try
            For Each cItm In Me
                If cItm.Bounds.Bottom > m_maxBottom Then
                    m_maxBottom = cItm.Bounds.Bottom
                End If
            Next
        Finally
        End Try
    End Sub

    Private Sub ResetMaxRight()
        Dim cItm As UIElementBase
        m_maxRight = 0
        Try
            For Each cItm In Me
                If cItm.Bounds.Right > m_maxRight Then
                    m_maxRight = cItm.Bounds.Right
                End If
            Next
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Names compare case-insensitively with the invariant culture. The first match is returned,
    ''' and Nothing is returned when there is no match or the list is empty.
    ''' </summary>
    Public Function GetElementByName(ByVal name As String) As UIElementBase
        Dim result As UIElementBase = Nothing
        Dim found As Boolean = False
        Dim element As UIElementBase
        Try
            For Each element In Me
                result = element
                If result.Name.Equals(name, StringComparison.InvariantCultureIgnoreCase) Then
                    found = True : Exit For
                End If
            Next
        Finally
        End Try

        If Not found Then
            Return Nothing
        End If

        Return result
    End Function

#End Region

#Region " Internal Functions "
    ''' <summary>
    ''' Returns True when at least one ButtonElement was pressed. Afterwards no button in the list
    ''' is pressed.
    ''' </summary>
    Friend Function ResetButtonElements() As Boolean
        Dim result As Boolean = False
        Dim i As Integer
        For i = 0 To MyBase.List.Count - 1
            If TypeOf (MyBase.List(i)) Is ButtonElement Then
                If CType(MyBase.List(i), ButtonElement).IsPressed Then
                    CType(MyBase.List(i), ButtonElement).IsPressed = False
                    result = True
                End If
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Use this method with caution.  It completely changes the order of the items in 
    ''' the collection.  The result is a sorted collection.  You should ensure that you
    ''' wish to change the order of items in this collection before calling this method.
    ''' </summary>
    Friend Sub SortByTabIndex()
        Dim unsortedList As New ArrayList
        Dim item As UIElementBase
        Try
            For Each item In Me
                unsortedList.Add(item)
            Next
        Finally
        End Try
        ' ArrayList.Sort is not stable, so elements the comparer ranks equal can end up in any
        ' order.
        unsortedList.Sort(New TabIndexComparer)
        ' Clear resets both maxima to 0 and raises ListChanged. Each re-Add then recomputes the
        ' maxima and raises ListChanged once per element.
        MyBase.Clear()
        Try
            For Each item In unsortedList
                Me.Add(item)
            Next
        Finally
        End Try
        unsortedList.Clear()
    End Sub
#End Region

End Class

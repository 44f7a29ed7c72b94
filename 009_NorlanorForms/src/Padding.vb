''' <summary>
''' The inner space of an element, changeable side by side (elements scale and adjust it in
''' place).
''' </summary>
Public Class Padding
    ''' <summary>
    ''' All four sides can be changed through the setters after construction. No range check is
    ''' made, so negative values are stored as given.
    ''' </summary>
    Private m_left As Integer
    Private m_top As Integer
    Private m_right As Integer
    Private m_bottom As Integer

    ''' <summary>
    ''' The same value is used on all four sides; for example, New Padding(4) gives Horizontal 8 and
    ''' Vertical 8.
    ''' </summary>
    Public Sub New(ByVal all As Integer)
        Me.New(all, all, all, all)
    End Sub

    Public Sub New(ByVal left As Integer, ByVal top As Integer, ByVal right As Integer, ByVal bottom As Integer)
        m_left = left
        m_top = top
        m_right = right
        m_bottom = bottom
    End Sub

    Public Property Left() As Integer
        Get
            Return m_left
        End Get
        Set(ByVal value As Integer)
            m_left = value
        End Set
    End Property

    Public Property Top() As Integer
        Get
            Return m_top
        End Get
        Set(ByVal value As Integer)
            m_top = value
        End Set
    End Property

    Public Property Right() As Integer
        Get
            Return m_right
        End Get
        Set(ByVal value As Integer)
            m_right = value
        End Set
    End Property

    Public Property Bottom() As Integer
        Get
            Return m_bottom
        End Get
        Set(ByVal value As Integer)
            m_bottom = value
        End Set
    End Property

    ''' <summary>
    ''' For example, New Padding(2, 3, 5, 7) gives Horizontal 7, the sum of left and right, and
    ''' Vertical 10, the sum of top and bottom.
    ''' </summary>
    Public ReadOnly Property Horizontal() As Integer
        Get
            Return m_left + m_right
        End Get
    End Property

    Public ReadOnly Property Vertical() As Integer
        Get
            Return m_top + m_bottom
        End Get
    End Property
End Class

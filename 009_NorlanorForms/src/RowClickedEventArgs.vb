''' <summary>
''' Event data for a row click, carrying the clicked row's index in the data source and its bounding
''' Rectangle. These are set either through the two-argument constructor or through the settable
''' properties.
''' </summary>
Public Class RowClickedEventArgs
    Inherits EventArgs

    Private m_dataSourceIndex As Integer
    Private m_RowBounds As Rectangle

    Public Property DataSourceIndex() As Integer
        Get
            Return m_dataSourceIndex
        End Get
        Set(ByVal value As Integer)
            m_dataSourceIndex = value
        End Set
    End Property

    Public Property RowBounds() As Rectangle
        Get
            Return m_RowBounds
        End Get
        Set(ByVal value As Rectangle)
            m_RowBounds = value
        End Set
    End Property

    Public Sub New()
    End Sub

    Public Sub New(ByVal dataSourceIndex As Integer, ByVal rowBounds As Rectangle)
        Me.m_dataSourceIndex = dataSourceIndex
        Me.m_RowBounds = rowBounds
    End Sub
End Class

''' <summary>
''' Event data sent before a field is edited. It carries the data source index, the field index and
''' the field element, all fixed at construction. Cancel is the only writable member, so it is how a
''' handler passes a decision back to the code that raised the event.
''' </summary>
Public Class EditStartingEventArgs
    Inherits EventArgs

    Private m_dataSourceIndex As Integer
    Private m_fieldIndex As Integer
    Private m_field As UIElementBase
    Private m_cancel As Boolean

    Public ReadOnly Property DataSourceIndex() As Integer
        Get
            Return (m_dataSourceIndex)
        End Get
    End Property

    Public ReadOnly Property FieldIndex() As Integer
        Get
            Return (m_fieldIndex)
        End Get
    End Property

    Public ReadOnly Property Field() As UIElementBase
        Get
            Return (m_field)
        End Get
    End Property

    Public Property Cancel() As Boolean
        Get
            Return (m_cancel)
        End Get
        Set(ByVal Value As Boolean)
            m_cancel = Value
        End Set
    End Property

    Public Sub New(ByVal dataSourceIndex As Integer, ByVal fieldIndex As Integer, ByVal field As UIElementBase)
        m_dataSourceIndex = dataSourceIndex
        m_fieldIndex = fieldIndex
        m_field = field
    End Sub
End Class

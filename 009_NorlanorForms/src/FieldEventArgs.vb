''' <summary>
''' Carries event data for clicks on fields and for edits to field values. FieldClickedEventArgs is
''' a plain settable bag describing where a click landed: area type, data source index, field index,
''' the element and its bounds. EditCommittedEventArgs fixes its five values in the constructor and
''' exposes them read-only, so handlers see the old and new value but cannot alter them.
''' EditCommittingEventArgs reuses that snapshot and adds a writable Cancel flag.
''' </summary>
Public Class FieldClickedEventArgs
    Inherits EventArgs

    Private m_areaType As AreaType
    Private m_dataSourceIndex As Integer
    Private m_fieldIndex As Integer
    Private m_field As UIElementBase
    Private m_fieldBounds As Drawing.Rectangle

    Public Property AreaType() As AreaType
        Get
            Return m_areaType
        End Get
        Set(ByVal value As AreaType)
            m_areaType = value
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

    Public Property FieldIndex() As Integer
        Get
            Return m_fieldIndex
        End Get
        Set(ByVal value As Integer)
            m_fieldIndex = value
        End Set
    End Property

    Public Property Field() As UIElementBase
        Get
            Return m_field
        End Get
        Set(ByVal value As UIElementBase)
            m_field = value
        End Set
    End Property

    Public Property FieldBounds() As Drawing.Rectangle
        Get
            Return m_fieldBounds
        End Get
        Set(ByVal value As Drawing.Rectangle)
            m_fieldBounds = value
        End Set
    End Property

    ''' <summary>
    ''' Leaves every field at its default: indexes 0, Field Nothing and an empty rectangle, so
    ''' callers using this form must set the properties they rely on.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(ByVal areaType As AreaType, ByVal dataSourceIndex As Integer, ByVal fieldIndex As Integer, ByVal field As UIElementBase, ByVal fieldBounds As Drawing.Rectangle)
        m_areaType = areaType
        m_dataSourceIndex = dataSourceIndex
        m_fieldIndex = fieldIndex
        m_field = field
        m_fieldBounds = fieldBounds
    End Sub
End Class

Public Class EditCommittedEventArgs
    Inherits EventArgs

    Private m_dataSourceIndex As Integer
    Private m_fieldIndex As Integer
    Private m_field As UIElementBase
    Private m_oldValue As Object
    Private m_newValue As Object

    Public ReadOnly Property DataSourceIndex() As Integer
        Get
            Return m_dataSourceIndex
        End Get
    End Property

    Public ReadOnly Property FieldIndex() As Integer
        Get
            Return m_fieldIndex
        End Get
    End Property

    Public ReadOnly Property Field() As UIElementBase
        Get
            Return m_field
        End Get
    End Property

    Public ReadOnly Property OldValue() As Object
        Get
            Return m_oldValue
        End Get
    End Property

    Public ReadOnly Property NewValue() As Object
        Get
            Return m_newValue
        End Get
    End Property

    ''' <summary>
    ''' Old and new values are stored as given, with no type check or comparison, so both may be
    ''' Nothing or equal.
    ''' </summary>
    Public Sub New(ByVal dataSourceIndex As Integer, ByVal fieldIndex As Integer, ByVal field As UIElementBase, ByVal oldvalue As Object, ByVal newValue As Object)
        m_dataSourceIndex = dataSourceIndex
        m_fieldIndex = fieldIndex
        m_field = field
        m_oldValue = oldvalue
        m_newValue = newValue
    End Sub
End Class

''' <summary>
''' Inherits the read-only snapshot of EditCommittedEventArgs and passes all five values straight
''' through to its constructor.
''' </summary>
Public Class EditCommittingEventArgs
    Inherits EditCommittedEventArgs

    Private m_cancel As Boolean

    ''' <summary>
    ''' Starts False; as the only settable member, it is the one way a handler can send an answer
    ''' back to the code that raised the event.
    ''' </summary>
    Public Property Cancel() As Boolean
        Get
            Return m_cancel
        End Get
        Set(ByVal value As Boolean)
            m_cancel = value
        End Set
    End Property

    Public Sub New(ByVal dataSourceIndex As Integer, ByVal fieldIndex As Integer, ByVal field As UIElementBase, ByVal oldValue As Object, ByVal newValue As Object)
        MyBase.New(dataSourceIndex, fieldIndex, field, oldValue, newValue)
    End Sub
End Class

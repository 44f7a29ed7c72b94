''' <summary>
''' Describes one validation outcome: which control, which row and element within it, its severity,
''' the message and field label, and whether it passed.
''' </summary>
Public Class ValidationResult

    ''' <summary>
    ''' The control this result refers to, whose GoToInvalidField accepts a ValidationResult.
    ''' </summary>
    Private _control As IValidatableControl
    ''' <summary>
    ''' Both indexes stay -1 unless a row or element is assigned.
    ''' </summary>
    Private _rowIndex As Integer = -1
    Private _elementIndex As Integer = -1
    ''' <summary>
    ''' Severity defaults to ValidationIgnore until it is set.
    ''' </summary>
    Private _errorLevel As ValidationErrorLevel = ValidationErrorLevel.ValidationIgnore
    Private _errorMessage As String = String.Empty
    Private _fieldDisplayName As String = String.Empty
    ''' <summary>
    ''' Defaults to False until it is set.
    ''' </summary>
    Private _isValid As Boolean

    Public Property Control() As IValidatableControl
        Get
            Return _control
        End Get
        Set(ByVal value As IValidatableControl)
            _control = value
        End Set
    End Property

    Public Property RowIndex() As Integer
        Get
            Return _rowIndex
        End Get
        Set(ByVal value As Integer)
            _rowIndex = value
        End Set
    End Property

    Public Property ElementIndex() As Integer
        Get
            Return _elementIndex
        End Get
        Set(ByVal value As Integer)
            _elementIndex = value
        End Set
    End Property

    Public Property ErrorLevel() As ValidationErrorLevel
        Get
            Return _errorLevel
        End Get
        Set(ByVal value As ValidationErrorLevel)
            _errorLevel = value
        End Set
    End Property

    Public Property FieldDisplayName() As String
        Get
            Return _fieldDisplayName
        End Get
        Set(ByVal value As String)
            _fieldDisplayName = value
        End Set
    End Property

    Public Property ErrorMessage() As String
        Get
            Return _errorMessage
        End Get
        Set(ByVal value As String)
            _errorMessage = value
        End Set
    End Property

    Public Property IsValid() As Boolean
        Get
            Return _isValid
        End Get
        Set(ByVal value As Boolean)
            _isValid = value
        End Set
    End Property

End Class

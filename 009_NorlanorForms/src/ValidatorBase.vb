' The base for validators. Subclasses decide validity, while this class holds the error-message
' resource key, the error level and an optional set of conditions that decide whether validation
' runs at all. CanPerformValidation evaluates those conditions against the data source, and
' ErrorMessage turns the key into localized text. ApplyConfig fills all of this from a
' configuration object, building one Condition for each configured entry.
Imports Norlanor

Public MustInherit Class ValidatorBase

    Private _errorMessageRK As String
    Private _errorLevel As ValidationErrorLevel
    Private _performValidationConditions As ConditionCollection

    Public MustOverride Function Validate(ByVal value As Object, ByVal dataSource As Object) As Boolean

    Public ReadOnly Property PerformValidationConditions() As ConditionCollection
        Get
            ' The collection is created on first access, so this property never returns Nothing.
            ' CanPerformValidation reads the field directly and so does not create it.
            If _performValidationConditions Is Nothing Then _performValidationConditions = New ConditionCollection()
            Return _performValidationConditions
        End Get
    End Property

    Public Overridable ReadOnly Property ErrorMessage() As String
        Get
            Dim msg As String = Nothing
            ' The default empty key is still looked up. The message is an empty string only when
            ' the key is Nothing or the lookup returns Nothing.
            If _errorMessageRK Is Nothing = False Then
                msg = CultureManager.GetString(_errorMessageRK)
            End If
            If msg Is Nothing Then
                msg = ""
            End If
            Return msg
        End Get
    End Property

    Public Property ErrorMessageRK() As String
        Get
            Return _errorMessageRK
        End Get
        Set(ByVal value As String)
            _errorMessageRK = value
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

    Public Sub New()
        _errorMessageRK = String.Empty
    End Sub

    Public Overridable Function CanPerformValidation(ByVal dataSource As Object) As Boolean
        ' With no conditions, validation always runs; otherwise the collection's logical operator
        ' combines the results.
        If _performValidationConditions Is Nothing OrElse _performValidationConditions.Count <= 0 Then Return True

        Return _performValidationConditions.EvaluateByLogicalOperator(dataSource)

    End Function

    Friend Sub ApplyConfig(ByVal config As Config.cValidatorBase)

        ' The numeric level from configuration is cast straight to the enum.
        Me.ErrorLevel = CType(config.ErrorLevel, ValidationErrorLevel)

        If String.IsNullOrEmpty(config.ErrorMessageRK) = False Then Me.ErrorMessageRK = config.ErrorMessageRK

        If config.PerformValidationConditions Is Nothing = False Then
            If String.IsNullOrEmpty(config.PerformValidationConditions.LogicalOperator) = False Then
                Me.PerformValidationConditions.LogicalOperator = config.PerformValidationConditions.LogicalOperator
            End If
            ' Conditions are appended to any already present, so applying configuration twice adds
            ' each one twice.
            For i As Int32 = 0 To config.PerformValidationConditions.ConditionList.Count - 1
                Dim c As New Condition()
                c.ApplyConfig(config.PerformValidationConditions.ConditionList(i))
                Me.PerformValidationConditions.Add(c)
            Next
        End If

    End Sub

End Class

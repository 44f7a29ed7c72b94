''' <summary>
''' Checks a value against either a fixed value or another property of the data source, using a
''' Condition operator, and supplies an error message for failures. Validate and ErrorMessage both
''' prefer PropertyToCompare over ValueToCompare whenever it is set. ApplyConfig always sets the
''' operator but leaves the compare values unchanged when the config strings are empty.
''' </summary>
Public Class CompareValidator
  Inherits ValidatorBase

#Region " Member Variables "
  Protected m_operator As Norlanor.Forms.Condition.ConditionOperator
  Protected m_valueToCompare As Object
  Protected m_propertyToCompare As String
  Protected m_CompareValue As Object
#End Region

#Region " Public Properties "
#Region " ErrorMessage "
  Public Overrides ReadOnly Property ErrorMessage() As String
    Get
      ' A resource message takes precedence. When its key is empty or the lookup returns Nothing,
      ' a default such as "Must be > 10" is built from the operator and the compare target.
      Dim message As String = Nothing

      If Not String.IsNullOrEmpty(Me.ErrorMessageRK) Then
        message = CultureManager.GetString(Me.ErrorMessageRK)
      End If

      If message Is Nothing Then
        Dim strTemp As String

        If Not String.IsNullOrEmpty(m_propertyToCompare) Then
          strTemp = m_propertyToCompare
        Else
          ' The text [null], in any letter case, is shown as NULL, and a Date value is formatted
          ' with the g pattern in the current culture.
          If CStr(m_valueToCompare).ToLower = "[null]" = False Then

            If TypeOf m_valueToCompare Is Date Then
              strTemp = DirectCast(m_valueToCompare, Date).ToString("g", CultureManager.CurrentCultureInfo)
            Else
              strTemp = CStr(m_valueToCompare)
            End If

          Else
            strTemp = "NULL"
          End If
        End If

        ' An operator not listed here leaves message as Nothing, which concatenation treats as
        ' empty, so only the compare target is returned.
        Select Case Me.Operator
          Case Condition.ConditionOperator.Equals
            message = "Must be = "
          Case Condition.ConditionOperator.GreaterThan
            message = "Must be > "
          Case Condition.ConditionOperator.LessThan
            message = "Must be < "
          Case Condition.ConditionOperator.NotEqual
            message = "Must be != "
          Case Condition.ConditionOperator.Contains
            message = "Must contain "
          Case Condition.ConditionOperator.StartsWith
            message = "Must start with "
          Case Condition.ConditionOperator.EndsWith
            message = "Must end with "
          Case Condition.ConditionOperator.GreaterThanOrEqual
            message = "Must be >= "
          Case Condition.ConditionOperator.LessThanOrEqual
            message = "Must be <= "
          Case Condition.ConditionOperator.RegExp
            message = "Must match pattern: "
          Case Condition.ConditionOperator.NegatedRegExp
            message = "Must not match pattern: "
          Case Condition.ConditionOperator.RegExpPartial
            message = "Must contain pattern: "
          Case Condition.ConditionOperator.NegatedRegExpPartial
            message = "Must not contain pattern: "
        End Select

        message += strTemp
      End If

      Return message
    End Get
  End Property
#End Region
#Region " Operator "
  Public Property [Operator]() As Norlanor.Forms.Condition.ConditionOperator
    Get
      Return Me.m_operator
    End Get
    Set(ByVal Value As Norlanor.Forms.Condition.ConditionOperator)
      Me.m_operator = Value
    End Set
  End Property
#End Region
#Region " ValueToCompare "
  Public Property ValueToCompare() As Object
    Get
      Return Me.m_valueToCompare
    End Get
    Set(ByVal Value As Object)
      Me.m_valueToCompare = Value
    End Set
  End Property
#End Region
#Region " PropertyToCompare"
  Public Property PropertyToCompare() As String
    Get
      Return Me.m_propertyToCompare
    End Get
    Set(ByVal Value As String)
      Me.m_propertyToCompare = Value
    End Set
  End Property
#End Region
#End Region

#Region " Public Methods "
#Region " Validate "
  ''' <summary>
  ''' Returns True without checking when CanPerformValidation rejects the data source, so a skipped
  ''' validator never reports an error.
  ''' </summary>
  Public Overloads Overrides Function Validate(ByVal value As Object, ByVal dataSource As Object) As Boolean
    If Not Me.CanPerformValidation(dataSource) Then
      Return True
    End If

    Dim valueToCompare As Object

    ' A property name, when set, takes precedence over the fixed value, and that property is read
    ' from dataSource at validation time.
    If String.IsNullOrEmpty(m_propertyToCompare) Then
      valueToCompare = m_valueToCompare
    Else
      valueToCompare = Util.PropertyUtil.GetPropertyValue(dataSource, m_propertyToCompare)
    End If

    Return Condition.Evaluate(value, Me.m_operator, valueToCompare)
  End Function
#End Region
#Region " ApplyConfig "
  Friend Overloads Sub ApplyConfig(ByVal config As Norlanor.Forms.Config.cCompareValidator)
    MyBase.ApplyConfig(config)

    Me.Operator = CType(config.Operator, Condition.ConditionOperator)
    ' ValueToCompare is stored as the config string, so Condition.Evaluate receives a string
    ' unless code later sets another value.
    If Not String.IsNullOrEmpty(config.ValueToCompare) Then
      Me.ValueToCompare = config.ValueToCompare
    End If
    If Not String.IsNullOrEmpty(config.PropertyToCompare) Then
      Me.PropertyToCompare = config.PropertyToCompare
    End If
  End Sub
#End Region
#End Region

End Class

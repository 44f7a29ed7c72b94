Imports System.Xml.Serialization
Imports System.Globalization
Imports Norlanor

Public Class Condition
  Private m_leftPropertyName As String = String.Empty
  Private m_operator As ConditionOperator = ConditionOperator.Equals
  Private m_rightStaticValue As Object
  Private m_rightPropertyName As String = String.Empty
  Private m_tag As String

  Public Enum ConditionOperator
    [Equals]
    GreaterThan
    LessThan
    NotEqual
    Contains
    StartsWith
    EndsWith
    GreaterThanOrEqual
    LessThanOrEqual
    RegExp
    NegatedRegExp
    RegExpPartial
    NegatedRegExpPartial
  End Enum

#Region "Props"

  ''' <summary>
  ''' Gets or sets the name of the left property name.
  ''' </summary>
  Public Property PropertyName() As String
    Get
      Return m_leftPropertyName
    End Get
    Set(ByVal value As String)
      ' Setting Nothing throws, since Equals is called on the new value.
      If value.Equals(m_leftPropertyName) Then Exit Property
      m_leftPropertyName = value
    End Set
  End Property

  ''' <summary>
  ''' The operator for the condition
  ''' </summary>
  Public Property [Operator]() As ConditionOperator
    Get
      Return m_operator
    End Get
    Set(ByVal value As ConditionOperator)
      m_operator = value
    End Set
  End Property

  ''' <summary>
  ''' Gets or sets the static operand
  ''' </summary>
  Public Property ValueToCompare() As Object
    Get
      Return m_rightStaticValue
    End Get
    Set(ByVal value As Object)
      m_rightStaticValue = value
    End Set
  End Property

  ''' <summary>
  ''' Gets or sets the name of the PropertyName to compare. If the propertyName is set to something
  ''' other than string.empty, the propertyNameToCompare has priority.
  ''' </summary>
  Public Property PropertyNameToCompare() As String
    Get
      Return m_rightPropertyName
    End Get
    Set(ByVal value As String)
      m_rightPropertyName = value
    End Set
  End Property

  ''' <summary>
  ''' Gets or sets the Tag.
  ''' </summary>
  Public Property Tag() As String
    Get
      Return m_tag
    End Get
    Set(ByVal value As String)
      m_tag = value
    End Set
  End Property

#End Region

#Region "Constructor"

  Public Sub New()
  End Sub

  ''' <summary>
  ''' Creates a condition with static operand
  ''' </summary>
  ''' <param name="propertyName"></param>
  ''' <param name="conOperator"></param>
  ''' <param name="valueToCompare"></param>
  ''' <remarks></remarks>
  Public Sub New(ByVal propertyName As String, ByVal conOperator As ConditionOperator, ByVal valueToCompare As Object)
    ' PropertyNameToCompare stays empty, so the static value is used.
    Me.New()
    m_leftPropertyName = propertyName
    m_operator = conOperator
    m_rightStaticValue = valueToCompare
  End Sub

  Public Sub New(ByVal propertyName As String, ByVal conOperator As ConditionOperator, ByVal valueToCompare As Object, ByVal tag As String)
    Me.New()
    m_leftPropertyName = propertyName
    m_operator = conOperator
    m_rightStaticValue = valueToCompare
    m_tag = tag
  End Sub
#End Region

#Region "Methods"

  ''' <summary>
  ''' Evaluates the condition against the passed in datasource.
  ''' </summary>
  ''' <param name="dataSource"></param>
  ''' <returns></returns>
  ''' <remarks>If the left portion does not exists, then evaluate to false.</remarks>
  Public Overridable Function Evaluate(ByVal dataSource As Object) As Boolean
    ' A non-empty PropertyNameToCompare wins over ValueToCompare. Both operands are read from the
    ' same data source.
    Return Evaluate(Util.PropertyUtil.GetPropertyValue(dataSource, m_leftPropertyName), _
                    m_operator, _
                    If(m_rightPropertyName.Length > 0, Util.PropertyUtil.GetPropertyValue(dataSource, m_rightPropertyName), m_rightStaticValue))

  End Function

  ''' <summary>
  ''' Evalutes the conditions function for high-level use.
  ''' </summary>
  ''' <param name="LeftValue">The left value to compare. If it is LogicalNull, then it is replaced with null automatically.</param>
  ''' <param name="conOperator">The operator</param>
  ''' <param name="RightValue">The right value to compare. If it is LogicalNull, it is replaced with null automatically.</param>
  ''' <returns></returns>
  ''' <remarks>
  ''' If the left value is null, then it will evaluate true only if the conOperator is equals and the right value is also null.
  ''' If only the right value is null, then it will evaluate true only if the conOperator is NotEqual.
  ''' </remarks>
  Public Shared Function Evaluate(ByVal LeftValue As Object, ByVal conOperator As ConditionOperator, ByVal RightValue As Object) As Boolean
    Dim result As Integer

    ' If either value is LogicalNull, then we replace it with null
    If LeftValue IsNot Nothing AndAlso Util.NullUtil.IsLogicalNull(LeftValue) Then LeftValue = Nothing
    ' Only the right side also accepts the literal "[NULL]", in any case, as null.
    If RightValue IsNot Nothing AndAlso RightValue.ToString().Equals("[NULL]", StringComparison.InvariantCultureIgnoreCase) Then RightValue = Nothing
    If RightValue IsNot Nothing AndAlso Util.NullUtil.IsLogicalNull(RightValue) Then RightValue = Nothing

    ' If the left value is null, we only evaluate true if both are null AND the conOperator is Equals.
    ' If only the right value is null, we only evaluate true if the conOperator is NotEqual.
    If LeftValue Is Nothing Then
      If RightValue Is Nothing AndAlso conOperator = ConditionOperator.Equals Then
        Return True
      Else
        ' if one is null and the other isn't then one side doe not equal the other side
        Return False
      End If
    ElseIf RightValue Is Nothing Then
      If conOperator = ConditionOperator.NotEqual Then
        Return True
      Else
        ' if one is null and the other isn't then one side doe not equal the other side
        Return False
      End If
    End If

    ' If the Operand types are not the same then attempt to convert the right value ToString into the left value type
    If Not LeftValue.GetType() Is RightValue.GetType() Then
      ' If the left was null then thie condition would already
      ' have failed. So no need to rtn null here.
      Try
        ' The right value is converted to the left value's type, never the reverse. Left Integer 5
        ' against right "5" compares 5 with 5. Enum names match ignoring case, and numbers parse
        ' with the invariant culture. A failed conversion returns False for every operator,
        ' NotEqual included.
        If (TypeOf LeftValue Is String) Then
          ' If the left is a string then use ToString
          RightValue = RightValue.ToString()
        Else
          If LeftValue.GetType().IsEnum Then
            ' If the left is an ENUM and the Right is enumName, then convert to the left type
            RightValue = [Enum].Parse(LeftValue.GetType(), RightValue.ToString(), True)
          Else
            ' Otherwise convert the rightValue to be the same type as leftValue
            RightValue = Convert.ChangeType(RightValue, LeftValue.GetType(), CultureInfo.InvariantCulture)
          End If
        End If
      Catch
        ' Conversion to LeftType failed so types are not the same therefor not equal
        Return False
      End Try
    End If

    ' At this point both left and right values are not null and are the same Type
    '
    ' If they are strings, we convert the Left and right value to lowercase strings
    If TypeOf LeftValue Is String Then
      ' Lowercasing uses the current culture, and ordering operators compare the lowercased
      ' strings. A regex pattern (the operators listed last) keeps its case, since "\D" is not
      ' "\d"; its Regex ignores case itself.
      LeftValue = LeftValue.ToString().ToLower()
      If conOperator < ConditionOperator.RegExp Then RightValue = RightValue.ToString().ToLower()
    End If

    Select Case conOperator
      Case ConditionOperator.Equals, _
           ConditionOperator.GreaterThan, _
           ConditionOperator.LessThan, _
           ConditionOperator.NotEqual, _
           ConditionOperator.GreaterThanOrEqual, _
           ConditionOperator.LessThanOrEqual
        ' These operators fall through to the IComparable Check below.
      Case ConditionOperator.Contains
        ' These operators do case-insensitive compare of toString
        Return LeftValue.ToString().ToLower().Contains(RightValue.ToString().ToLower())
      Case ConditionOperator.StartsWith
        ' These operators do case-insensitive compare of toString
        Return LeftValue.ToString().ToLower().StartsWith(RightValue.ToString().ToLower())
      Case ConditionOperator.EndsWith
        ' These operators do case-insensitive compare of toString
        Return LeftValue.ToString().ToLower().EndsWith(RightValue.ToString().ToLower())
      ' The right value is passed first and the left value second.
      Case ConditionOperator.RegExp
        ' These operators do regexp using strings.
        Return Util.RegExUtil.EvaluateRegExExactMatch(RightValue.ToString(), LeftValue.ToString)
      Case ConditionOperator.NegatedRegExp
        ' These operators do regexp using strings.
        Return Not Util.RegExUtil.EvaluateRegExExactMatch(RightValue.ToString(), LeftValue.ToString)
      Case ConditionOperator.RegExpPartial
        ' These operators do regexp using strings.
        Return Util.RegExUtil.EvaluateRegExPartialMatch(RightValue.ToString(), LeftValue.ToString)
      Case ConditionOperator.NegatedRegExpPartial
        ' These operators do regexp using strings.
        Return Not Util.RegExUtil.EvaluateRegExPartialMatch(RightValue.ToString(), LeftValue.ToString)
      ' Reached for operator values outside the enum, such as an unchecked number from
      ' configuration.
      Case Else
        Return False  'No Operator set on condition - Just returns False
    End Select

    ' At this point we now perform an icomparable compare to do the compare for all other operators.
    result = CType(LeftValue, IComparable).CompareTo(RightValue)
    ' Reaching here means the cast above succeeded. A left type without IComparable throws instead
    ' of returning False.
    Select Case conOperator
      Case ConditionOperator.Equals
        If result.Equals(0) Then
          Return True
        End If
      Case ConditionOperator.GreaterThan
        If result > 0 Then
          Return True
        End If
      Case ConditionOperator.LessThan
        If result < 0 Then
          Return True
        End If
      Case ConditionOperator.NotEqual
        If Not result.Equals(0) Then
          Return True
        End If
      Case ConditionOperator.GreaterThanOrEqual
        If result >= 0 Then
          Return True
        End If
      Case ConditionOperator.LessThanOrEqual
        If result <= 0 Then
          Return True
        End If
    End Select

    Return False
  End Function

  ''' <summary>
  ''' Empty config values keep the current ones, but Tag is always replaced. The operator number is
  ''' cast without a range check.
  ''' </summary>
  Friend Overloads Sub ApplyConfig(ByVal config As Config.cCondition)
    If Not String.IsNullOrEmpty(config.PropertyName) Then _
      PropertyName = config.PropertyName
    [Operator] = CType(config.Operator, ConditionOperator)
    If Not String.IsNullOrEmpty(config.ValueToCompare) Then _
      ValueToCompare = config.ValueToCompare
    If Not String.IsNullOrEmpty(config.PropertyToCompare) Then _
      PropertyNameToCompare = config.PropertyToCompare
    Tag = config.Tag
  End Sub

#End Region

End Class

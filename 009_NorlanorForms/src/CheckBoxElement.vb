' Draws a themed checkbox image chosen by a property of the bound data object, and lets callers
' read, toggle or set that property. OnDrawContent reads the value through GetRawPropertyValue,
' picks TrueImageSK or FalseImageSK, and draws that theme image aligned inside the bounds after
' border and padding are removed. ReversePropertyValue negates boolean values and swaps numbers
' between zero and one while keeping their runtime type. ApplyConfig copies the image keys, the
' property name, the editability flag and the edit conditions from a config object.
Imports Norlanor.Util
''' <summary>
''' Handler signature for IShowTruncatedContent.ShowContentBubble.
''' </summary>
Public Delegate Sub ShowContentBubbleEventHandler(ByVal sender As Object, ByVal e As ShowTruncatedContentEventArgs)

Public Class CheckBoxElement
    Inherits UIElementBase

#Region "INSTANCE VARIABLES"
    ''' <summary>
    ''' Default theme image keys; ApplyConfig replaces them only with non-empty keys from the
    ''' config.
    ''' </summary>
    Private _trueImageSK As String = "checkbox.checked"
    Private _falseImageSK As String = "checkbox"
    Private _propertyName As String = String.Empty
    Private _isEditable As Boolean = True
    ''' <summary>
    ''' Filled by ApplyConfig and emptied and released on explicit Dispose.
    ''' </summary>
    Private _editConditions As New ConditionCollection
#End Region

#Region "PUBLIC PROPERTIES"
    Public ReadOnly Property EditConditions() As ConditionCollection
        Get
            Return _editConditions
        End Get
    End Property

    Public Property TrueImageSK() As String
        Get
            Return _trueImageSK
        End Get
        Set(ByVal value As String)
            _trueImageSK = value
        End Set
    End Property

    Public Property FalseImageSK() As String
        Get
            Return _falseImageSK
        End Get
        Set(ByVal value As String)
            _falseImageSK = value
        End Set
    End Property

    Public Property IsEditable() As Boolean
        Get
            Return _isEditable
        End Get
        Set(ByVal value As Boolean)
            _isEditable = value
        End Set
    End Property

    Public Property PropertyName() As String
        Get
            Return _propertyName
        End Get
        Set(ByVal value As String)
            _propertyName = value
        End Set
    End Property

#End Region

#Region "INITIALIZER"
    Public Sub New()
        MyBase.New()
    End Sub
#End Region

#Region "PROTECTED METHODS"
    Protected Overrides Sub OnDrawContent(ByVal gx As Graphics, ByVal offsetX As Integer, ByVal offsetY As Integer, ByVal dataSource As Object)

        ' get bounds and apply border width and padding
        Dim x As Integer = offsetX + m_bounds.Left + Me.BorderWidth + 1
        ' Each side loses BorderWidth plus one pixel; a 40-pixel-wide bounds with BorderWidth 1
        ' leaves 36 pixels, starting 2 pixels in.
        Dim w As Integer = m_bounds.Width - (Me.BorderWidth * 2) - 2
        Dim y As Integer = offsetY + m_bounds.Top + Me.BorderWidth + 1
        Dim h As Integer = m_bounds.Height - (Me.BorderWidth * 2) - 2

        If m_padding IsNot Nothing Then
            x += m_padding.Left
            y += m_padding.Top
            w -= m_padding.Horizontal
            h -= m_padding.Vertical
        End If

        Dim rawPropertyValue As Object = Me.GetRawPropertyValue(dataSource)
        Dim isTrue As Boolean = False
        ' Nothing counts as unchecked, and non-zero numbers count as checked; a value CBool cannot
        ' convert throws here.
        If Not rawPropertyValue Is Nothing AndAlso CBool(rawPropertyValue) Then isTrue = True

        Dim imageRK As String = If(Not isTrue, _falseImageSK, _trueImageSK)

        ' An empty key for the current state means nothing is drawn for that state.
        If imageRK.Length <= 0 Then Return

        Dim imageToDraw As Bitmap = ThemeManager.CurrentTheme.GetImage(imageRK)
        ' A key missing from the current theme also draws nothing instead of failing.
        If imageToDraw Is Nothing Then Return
        NorlanorDraw.DrawImageAligned(imageToDraw, Me.ContentAlignment, New Rectangle(x, y, w, h), gx, ThemeManager.CurrentTheme.GetColor("transparent"))

    End Sub

    Protected Friend Function GetRawPropertyValue(ByVal dataSource As Object) As Object

        Return PropertyUtil.GetPropertyValue(dataSource, _propertyName)

    End Function

    Protected Friend Sub ReversePropertyValue(ByVal dataSource As Object)

        Dim rawPropertyValue As Object = Me.GetRawPropertyValue(dataSource)
        If rawPropertyValue Is Nothing Then Return

        ' Values IsNumeric rejects are negated as booleans; CType throws if such a value is not
        ' convertible to Boolean.
        If Not IsNumeric(rawPropertyValue) Then
            Dim isTrue As Boolean = Not CType(rawPropertyValue, Boolean)
            Me.SetPropertyValue(dataSource, isTrue)
        Else
            ' CInt rounds, so 0.4 counts as zero and becomes 1, while 5 becomes 0.
            If CInt(rawPropertyValue) = 0 Then
                ' ChangeType converts the new 0 or 1 to the property's own type, so a Decimal 0
                ' becomes a Decimal 1 rather than an Integer.
                Me.SetPropertyValue(dataSource, Convert.ChangeType(1, rawPropertyValue.GetType, Nothing))
            Else
                Me.SetPropertyValue(dataSource, Convert.ChangeType(0, rawPropertyValue.GetType, Nothing))
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns whatever Boolean PropertyUtil.SetPropertyValue reports for the named property.
    ''' </summary>
    Protected Friend Function SetPropertyValue(ByVal dataSource As Object, ByVal newValue As Object) As Boolean

        Return PropertyUtil.SetPropertyValue(dataSource, _propertyName, newValue)

    End Function

    ''' <summary>
    ''' Adds nothing to the print XML builder.
    ''' </summary>
    Protected Overrides Sub AppendPrintContentXml(ByVal sb As System.Text.StringBuilder, ByRef currentFont As System.Drawing.Font, ByVal offsetX As Integer, ByVal offsetY As Integer, ByVal dataSource As Object)

    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' Edit conditions are released only on explicit disposal, and base disposal still runs
            ' in the Finally block.
            If disposing AndAlso _editConditions IsNot Nothing Then
                _editConditions.Clear()
                _editConditions = Nothing
            End If
        Catch ex As Exception
            If Not disposing Then Throw New Exception("Error in CheckBoxElement.Dispose - See Inner Exception for details.", ex)
            Throw ex
        Finally
            MyBase.Dispose(disposing)
            If Not disposing Then GC.SuppressFinalize(Me)
        End Try

    End Sub

#End Region

#Region "FRIEND METHODS"
    Friend Overloads Sub ApplyConfig(ByVal config As Norlanor.Forms.Config.cCheckboxElement)
        MyBase.ApplyConfig(config)
        If Not String.IsNullOrEmpty(config.TrueIconSK) Then TrueImageSK = config.TrueIconSK
        If Not String.IsNullOrEmpty(config.FalseIconSK) Then FalseImageSK = config.FalseIconSK
        PropertyName = config.PropertyName
        IsEditable = config.IsEditable
        If Not config.EditConditions Is Nothing Then
            ' The operator is copied only when it is non-empty, so the collection's own default
            ' remains otherwise.
            If Not String.IsNullOrEmpty(config.EditConditions.LogicalOperator) Then EditConditions.LogicalOperator = config.EditConditions.LogicalOperator
            ' Each config condition becomes a new Condition that is appended, so applying a config
            ' twice leaves both sets in EditConditions.
            For i As Integer = 0 To config.EditConditions.ConditionList.Count - 1
                Dim eCond As New Condition
                eCond.ApplyConfig(config.EditConditions.ConditionList(i))
                EditConditions.Add(eCond)

            Next
        End If

    End Sub

#End Region

End Class

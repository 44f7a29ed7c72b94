''' <summary>
''' Evaluates a numeric expression against a data object and shows the result as text, formatted
''' with a culture-dependent format string. ApplyConfig copies the expression and the format key
''' FormatStringRK from the config. ApplyCulture then looks that key up through CultureManager and
''' stores the format string that GetTextFromData uses. Formatting therefore takes effect only after
''' ApplyCulture has run, and each GetTextFromData call replaces the cached Text.
''' </summary>
Public Class CalculatedElement
    Inherits TextElementBase
    Implements ICultureUser

#Region "INSTANCE VARIABLES"
    ''' <summary>
    ''' Holds the text from the most recent GetTextFromData call, or whatever was last assigned
    ''' through Text.
    ''' </summary>
    Private _text As String = String.Empty
    ''' <summary>
    ''' Filled only by ApplyCulture; while empty, results use plain Double.ToString.
    ''' </summary>
    Private _formatString As String = String.Empty
    Private _formatStringRK As String = String.Empty
    Private _expression As String = String.Empty

#End Region

#Region "PUBLIC PROPERTIES"
    Public Property Text() As String
        Get
            Return _text
        End Get
        Set(ByVal value As String)
            _text = value
        End Set
    End Property

    Public Property FormatStringRK() As String
        Get
            Return _formatStringRK
        End Get
        Set(ByVal value As String)
            _formatStringRK = value
        End Set
    End Property

    Public Property Expression() As String
        Get
            Return _expression
        End Get
        Set(ByVal value As String)
            _expression = value
        End Set
    End Property
#End Region

#Region "INITIALIZER"
    Public Sub New()
        MyBase.New()
    End Sub
#End Region

#Region "FINALIZER"
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                _text = Nothing
            End If
        Catch ex As Exception
            If Not disposing Then Throw New Exception("Error in TextElement.Dispose - See Inner Exception for details.", ex)
            Throw ex
        Finally
            MyBase.Dispose(disposing)
            If Not disposing Then GC.SuppressFinalize(Me)
        End Try
    End Sub

    Protected Overrides Sub Finalize()
        Try
            Dispose(False)
        Catch ex As Exception
            Throw New Exception("Error in TextElement.Finalize - See Inner Exception for details.", ex)
        End Try
    End Sub

#End Region

#Region "PUBLIC METHODS"
    Friend Overloads Sub ApplyConfig(ByVal config As Norlanor.Forms.Config.cCalculatedElement)
        MyBase.ApplyConfig(config)
        Expression = config.Expression
        FormatStringRK = config.FormatStringRK
    End Sub

    ''' <summary>
    ''' Recomputes on every call, so Text always reflects the last data object evaluated.
    ''' </summary>
    Friend Overrides Function GetTextFromData(ByVal dataSource As Object) As String

        Try
            Dim result As Double = Norlanor.Util.EvalUtil.Eval(_expression, dataSource)
            ' An expression yielding 2.5 gives "2.5" with no format string, or whatever
            ' CultureManager.FormatObject produces for the looked-up format.
            _text = If(String.IsNullOrEmpty(_formatString), result.ToString, CultureManager.FormatObject(result, _formatString))
        Catch
            ' Any failure in evaluation or formatting shows ERROR instead of propagating, so
            ' drawing continues.
            _text = "ERROR"
        End Try

        Return _text

    End Function

    Public Sub ApplyCulture() Implements ICultureUser.ApplyCulture
        ' An empty key leaves the previous format string in place rather than clearing it.
        If String.IsNullOrEmpty(_formatStringRK) Then Return
        _formatString = CultureManager.GetString(_formatStringRK)
    End Sub

#End Region

End Class

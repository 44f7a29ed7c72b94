' An obsolete validator that accepts a value lying within an inclusive range from MinValue to
' MaxValue. The bounds are held as strings and, on every Validate call, converted to the runtime
' type of the value being checked. Enums are parsed by name ignoring case, and other types go
' through Convert.ChangeType with the invariant culture. The converted bounds are kept in fields
' that ErrorMessage reads, so its fallback text reflects the most recent Validate call.
' ApplyConfig copies only non-empty bounds from a cRangeValidator configuration.
Imports System.ComponentModel
Imports Norlanor.Forms.Config
Imports System.Globalization

<Obsolete("Range Validator has been deprecated. Use a combination of CompareValidator objects to validate a range.")> _
Public Class RangeValidator
    Inherits ValidatorBase

#Region " Member Variables "

    Protected m_minValue As String
    Protected m_maxValue As String
    Private m_compareMinVal As Object
    Private m_compareMaxVal As Object

#End Region

#Region " Properties "

    Public Overrides ReadOnly Property ErrorMessage() As String
        Get
            Dim message As String = Nothing
            ' A localized message from the resource key is preferred; the range text is built only
            ' when no key is set or the lookup returns Nothing.
            If ErrorMessageRK IsNot Nothing AndAlso ErrorMessageRK.Length > 0 Then
                message = CultureManager.GetString(ErrorMessageRK)
            End If
            If message Is Nothing Then
                ' A DateTime minimum uses the current culture's short "g" pattern. For bounds 1
                ' and 10 the message reads " >= 1 AND  <= 10".
                Dim minValStr As String = If(TypeOf m_compareMinVal Is DateTime, _
                    DirectCast(m_compareMinVal, DateTime).ToString("g", CultureManager.CurrentCultureInfo), _
                    CStr(m_compareMinVal))
                message = " >= " & minValStr & " AND " & " <= " & m_compareMaxVal
            End If
            Return message
        End Get
    End Property

    Public Property MinValue() As String
        Get
            Return m_minValue
        End Get
        Set(ByVal value As String)
            m_minValue = value
        End Set
    End Property

    Public Property MaxValue() As String
        Get
            Return m_maxValue
        End Get
        Set(ByVal value As String)
            m_maxValue = value
        End Set
    End Property

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Default constructor.
    ''' </summary>
    ''' <remarks>
    ''' Creates a new <see cref="RangeValidator"></see> object.
    ''' </remarks>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Creates a new <see cref="RangeValidator"></see> object.
    ''' </summary>
    ''' <remarks>Overloaded constructor.</remarks>
    Public Sub New(ByVal minVal As String, ByVal maxVal As String)
        MyBase.New()
        m_minValue = minVal
        m_maxValue = maxVal
    End Sub

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Validate code
    ''' </summary>
    ''' <param name="value">Data to validate</param>
    ''' <param name="dataSource">Data source</param>
    ''' <returns>True or False</returns>
    Public Overrides Function Validate(ByVal value As Object, ByVal dataSource As Object) As Boolean
        Dim valueValidated As Boolean = False

        ' A Nothing value fails validation without throwing.
        If value IsNot Nothing Then
            Try
                If value.GetType().IsEnum Then
                    ' Enum bounds may be member names in any case, e.g. "low" matches a member
                    ' named Low.
                    m_compareMinVal = [Enum].Parse(value.GetType(), m_minValue, True)
                    m_compareMaxVal = [Enum].Parse(value.GetType(), m_maxValue, True)
                Else
                    ' Bounds must use invariant formats, e.g. "1.5" rather than "1,5" when the
                    ' value is a Double.
                    m_compareMinVal = Convert.ChangeType(m_minValue, value.GetType(), CultureInfo.InvariantCulture)
                    m_compareMaxVal = Convert.ChangeType(m_maxValue, value.GetType(), CultureInfo.InvariantCulture)
                End If
                ' The value must implement IComparable. Both ends are inclusive: with bounds 1 and
                ' 10, the values 1 and 10 pass while 0 and 11 fail.
                Dim compare As IComparable = CType(value, IComparable)
                If compare.CompareTo(m_compareMinVal) >= 0 AndAlso _
                compare.CompareTo(m_compareMaxVal) <= 0 Then
                    valueValidated = True
                End If
            Catch ex As Exception
                ' An unparsable bound or a value that is not IComparable is reported here as one
                ' wrapped exception.
                Throw New Exception("RangeValidator: Condition cannot be evaluated. See Inner Exception.", ex)
            End Try
        End If
        Return valueValidated
    End Function

#End Region

#Region " Internal Methods "

    Friend Overloads Sub ApplyConfig(ByVal config As cRangeValidator)
        MyBase.ApplyConfig(config)
        ' An empty config bound keeps the current value, such as one set by the two-argument
        ' constructor.
        If Not String.IsNullOrEmpty(config.MinValue) Then
            Me.MinValue = config.MinValue
        End If
        If Not String.IsNullOrEmpty(config.MaxValue) Then
            Me.MaxValue = config.MaxValue
        End If
    End Sub

#End Region

End Class

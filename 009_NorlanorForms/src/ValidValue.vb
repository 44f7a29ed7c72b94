' Lookup values read from XML. A ValidValueCategory groups ValidValue entries under a key, and
' each ValidValue holds a code, a sequence, a default flag and resource keys for its short and
' long text. ShortText and LongText turn those keys into display text through
' CultureManager.GetString. GetFormattedDisplayText fills placeholders in a format string with the
' code and those texts.
Imports System.Xml.Serialization
Imports System.Collections.Generic
Imports System.Text
Public Class ValidValueCategory

#Region " Properties "

    Private m_validValueList As List(Of ValidValue)

    ' Replaced 'category' with a more extensible search term, can be anything.
    <XmlAttribute("key")> _
    Public Property Key() As String


    <XmlElement("ValidValue")> _
    Public Property ValidValueList() As List(Of ValidValue)
        Get
            Return m_validValueList
        End Get
        Set(ByVal value As List(Of ValidValue))
            m_validValueList = value
        End Set
    End Property

#End Region

#Region " Constructors "

    Public Sub New()

        ' Creating the list here gives a category with no ValidValue children an empty list, not
        ' Nothing.
        Me.m_validValueList = New List(Of ValidValue)

    End Sub

#End Region


End Class


Public Class ValidValue

#Region " Properties "

    Private m_shortRK As String
    Private m_longRK As String

    <XmlAttribute("valueCode")> _
    Public Property ValueCode() As String

    <XmlAttribute("sequence")> _
    Public Property Sequence() As Integer

    <XmlAttribute("isDefault")> _
    Public Property IsDefault() As Boolean

    <XmlAttribute("shortRK")> _
    Public Property ShortRK() As String
        Get
            Return m_shortRK
        End Get
        Set(ByVal value As String)
            m_shortRK = value
        End Set
    End Property

    <XmlAttribute("longRK")> _
    Public Property LongRK() As String
        Get
            Return m_longRK
        End Get
        Set(ByVal value As String)
            m_longRK = value
        End Set
    End Property


    Public ReadOnly Property ShortText() As String
        Get
            ' The text is looked up on every read, not cached, so it follows whatever
            ' CultureManager returns at that moment.
            Return CultureManager.GetString(Me.m_shortRK)
        End Get
    End Property

    Public ReadOnly Property LongText() As String
        Get
            Return CultureManager.GetString(Me.m_longRK)
        End Get
    End Property

#End Region

#Region " Constructors "

    Public Sub New()

    End Sub

#End Region

#Region " Methods "

    Public Function GetFormattedDisplayText(ByVal formatString As String) As String

        ' format string can contain the following composition strings:
        '      {c}: add the code
        '      {code}: add the code
        '      {s}: add the shortName
        '      {short}: add the shortName
        '      {l}: add the longName
        '      {long}: add the longName

        Dim res As New StringBuilder

        ' Example: with ValueCode "A", the format "{c} - {long}" becomes "A - " followed by the
        ' long text; text outside the placeholders is kept as written.
        res.Append(formatString)

        ' Replacements run in this order over the whole built string and are case-sensitive, so
        ' "{C}" is left alone. A code or short text that itself contains a later placeholder such
        ' as "{l}" is expanded by the later calls too.
        res.Replace("{c}", Me.ValueCode)
        res.Replace("{code}", Me.ValueCode)

        res.Replace("{s}", Me.ShortText)
        res.Replace("{short}", Me.ShortText)

        res.Replace("{l}", Me.LongText)
        res.Replace("{long}", Me.LongText)

        Return res.ToString

    End Function

#End Region

End Class

' Defines event data for truncated content and for SipType-driven edit requests, an image element
' that blinks and switches icons by data conditions, and XML settings classes that build their
' runtime objects. IconElement draws through OnDrawContent, which first toggles its blink phase,
' then shrinks its bounds by border and padding and draws a theme image or a file. Its settings
' come from cIconElement through ApplyConfig, which copies plain values and rebuilds the condition
' lists. The Config classes hold XML attributes and child elements, and ToElement or ToValidator
' creates the matching runtime object and applies the settings to it.
Imports System
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Text
Imports System.IO
Imports System.Text
Imports System.Windows.Forms

#If WindowsCE Then
Imports Microsoft.WindowsCE.Forms
#End If

Imports Norlanor
Imports Norlanor.Forms.Config

''' <summary>
''' Settable bag naming an element with its full content and length; the parameterless constructor
''' leaves the strings Nothing and the length 0.
''' </summary>
Public Class ShowTruncatedContentEventArgs
    Inherits EventArgs

    Private _elementName As String
    Private _elementContent As String
    Private _elementLength As Integer

    Public Property ElementName() As String
        Get
            Return _elementName
        End Get
        Set(ByVal value As String)
            _elementName = value
        End Set
    End Property

    Public Property ElementContent() As String
        Get
            Return _elementContent
        End Get
        Set(ByVal value As String)
            _elementContent = value
        End Set
    End Property

    Public Property ElementLength() As Integer
        Get
            Return _elementLength
        End Get
        Set(ByVal value As Integer)
            _elementLength = value
        End Set
    End Property


    Public Sub New()

    End Sub


End Class

''' <summary>
''' Describes an edit request: which SipType to show and, for the edit, the target object, property
''' name and type, mask, maximum length and password character. Defaults are SipType.ShowStandard,
''' date format "d", an empty property name and EditMask.None; every other field starts at its
''' type's default value.
''' </summary>
Public Class ShowSipEventArgs
    Inherits EventArgs

    Private _sipType As SipType = SipType.ShowStandard

    ''' <summary>
    ''' "d" is the .NET short date standard format string.
    ''' </summary>
    Private _dateFormatString As String = "d"
    Private _signatureDataSource As Object
    Private _signaturePropertyName As String
    Private _autoClearSignature As Boolean
    Private m_EditFullScreen As Boolean
    Private m_TargetDataSource As Object
    Private m_TargetPropertyName As String = String.Empty
    Private m_TargetPropertyType As System.Type
    Private m_TextRK As String

    Private m_mask As EditMask = EditMask.None
    Private m_maxLen As Integer
    Private m_passwordChar As Char

    Public Property SipType() As SipType
        Get
            Return _sipType
        End Get
        Set(ByVal value As SipType)
            _sipType = value
        End Set
    End Property

    Public Property DateFormatString() As String
        Get
            Return _dateFormatString
        End Get
        Set(ByVal value As String)
            _dateFormatString = value
        End Set
    End Property

    Public Property SignatureDataSource() As Object
        Get
            Return _signatureDataSource
        End Get
        Set(ByVal value As Object)
            _signatureDataSource = value
        End Set
    End Property

    Public Property SignaturePropertyName() As String
        Get
            Return _signaturePropertyName
        End Get
        Set(ByVal value As String)
            _signaturePropertyName = value
        End Set
    End Property

    Public Property AutoClearSignature() As Boolean
        Get
            Return _autoClearSignature
        End Get
        Set(ByVal value As Boolean)
            _autoClearSignature = value
        End Set
    End Property

    Public Property EditFullScreen() As Boolean
        Get
            Return m_EditFullScreen
        End Get
        Set(ByVal Value As Boolean)
            m_EditFullScreen = Value
        End Set
    End Property

    Public Property TargetDataSource() As Object
        Get
            Return m_TargetDataSource
        End Get
        Set(ByVal Value As Object)
            m_TargetDataSource = Value
        End Set
    End Property

    Public Property TargetPropertyName() As String
        Get
            Return m_TargetPropertyName
        End Get
        Set(ByVal Value As String)
            m_TargetPropertyName = Value
        End Set
    End Property

    Public Property TargetPropertyType() As System.Type
        Get
            Return m_TargetPropertyType
        End Get
        Set(ByVal Value As System.Type)
            m_TargetPropertyType = Value
        End Set
    End Property

    Public Property TextRK() As String
        Get
            Return m_TextRK
        End Get
        Set(ByVal Value As String)
            m_TextRK = Value
        End Set
    End Property

    Public Property Mask() As EditMask
        Get
            Return m_mask
        End Get
        Set(ByVal Value As EditMask)
            m_mask = Value
        End Set
    End Property

    Public Property MaxLen() As Integer
        Get
            Return m_maxLen
        End Get
        Set(ByVal Value As Integer)
            m_maxLen = Value
        End Set
    End Property

    Public Property PasswordChar() As Char
        Get
            Return m_passwordChar
        End Get
        Set(ByVal Value As Char)
            m_passwordChar = Value
        End Set
    End Property

    Public Sub New()
    End Sub
End Class

''' <summary>
''' Draws one icon picked by conditions over the data source, or blinks by flipping a phase flag on
''' every draw; with no BlinkIconSK set, alternate draws paint nothing, so the icon appears and
''' vanishes.
''' </summary>
Public Class IconElement
    Inherits UIElementBase

#Region "Member Variables"
    Private m_iconConditions As ConditionCollection
    Private m_defaultIconSK As String
    Private m_loadImageFromFile As Boolean

    ''' <summary>
    ''' m_blink is the configured switch; m_isBlinking is the phase flipped by each CheckBlinking
    ''' call.
    ''' </summary>
    Private m_blink As Boolean
    Private m_blinkConditions As ConditionCollection
    Private m_isBlinking As Boolean
    Private m_blinkIconSK As String
#End Region

#Region "Public Properties"
    Public Property LoadImageFromFile() As Boolean
        Get
            Return m_loadImageFromFile
        End Get
        Set(ByVal value As Boolean)
            m_loadImageFromFile = value
        End Set
    End Property

    Public Property DefaultIconSK() As String
        Get
            Return m_defaultIconSK
        End Get
        Set(ByVal Value As String)
            m_defaultIconSK = Value
            ' Keeps the condition collection's DefaultTag equal to DefaultIconSK; the constructor
            ' must create m_iconConditions before this setter can run.
            m_iconConditions.DefaultTag = Value
        End Set
    End Property

    Public Property Blink() As Boolean
        Get
            Return m_blink
        End Get
        Set(ByVal Value As Boolean)
            m_blink = Value
        End Set
    End Property

    Public Property BlinkIconSK() As String
        Get
            Return m_blinkIconSK
        End Get
        Set(ByVal Value As String)
            m_blinkIconSK = Value
        End Set
    End Property

    Public ReadOnly Property IconConditions() As ConditionCollection
        Get
            Return m_iconConditions
        End Get
    End Property


    Public ReadOnly Property BlinkConditions() As ConditionCollection
        Get
            Return m_blinkConditions
        End Get
    End Property


#End Region

#Region "Constructors / Dispose"
    Public Sub New()
        ' Icons are not selectable; both SK strings start empty rather than Nothing, so the Length
        ' checks in drawing work on a new element.
        IsSelectable = False
        m_defaultIconSK = String.Empty
        m_blinkIconSK = String.Empty

        m_iconConditions = New ConditionCollection
        m_iconConditions.DefaultTag = String.Empty

        m_blinkConditions = New ConditionCollection
    End Sub

    ''' <summary>
    ''' Clears and drops both condition collections only when disposing; the base Dispose runs in
    ''' Finally either way, and finalization is suppressed only on an explicit dispose.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                If Not m_iconConditions Is Nothing Then
                    m_iconConditions.Clear()
                    m_iconConditions = Nothing
                End If

                If Not m_blinkConditions Is Nothing Then
                    m_blinkConditions.Clear()
                    m_blinkConditions = Nothing
                End If
            End If

        Catch ex As Exception
            ' A failure during an explicit dispose is wrapped with a message naming this class;
            ' the base Dispose in Finally still runs.
            If disposing Then
                Throw New System.Exception("Error in IconElement.Dispose - See Inner Exception for details.", ex)
            Else
                Throw ex
            End If
        Finally
            ' Call Dispose on your base class.
            MyBase.Dispose(disposing)

            If disposing Then
                GC.SuppressFinalize(Me)
            End If
        End Try
    End Sub

    Protected Overrides Sub Finalize()
        Try
            Dispose(False)

        Catch ex As Exception
            Throw New System.Exception("Error in IconElement.Finalize - See Inner Exception for details.", ex)
        End Try
    End Sub

#End Region

#Region "Private Methods"
    Protected Overrides Sub OnDrawContent(ByVal gx As Graphics, ByVal offsetX As Integer, ByVal offsetY As Integer, ByVal dataSource As Object)
        CheckBlinking(dataSource)
        ' In the blink phase with no blink icon nothing is drawn, so the icon vanishes on every
        ' second draw.
        If m_isBlinking AndAlso String.IsNullOrEmpty(m_blinkIconSK) Then
            Exit Sub
        End If

        ' Each bordered side trims BorderWidth, then padding trims further; e.g. bounds (10, 5,
        ' 40, 30) at offset 0 with Border.All, width 1 and padding 2 on every side give left 13,
        ' top 8, width 34, height 24.
        Dim left As Integer = offsetX + m_bounds.Left
        Dim width As Integer = m_bounds.Width
        Dim top As Integer = offsetY + m_bounds.Top
        Dim height As Integer = m_bounds.Height

        If (Me.BorderStyle And Border.Top) = Border.Top Then
            top += Me.BorderWidth
            height -= Me.BorderWidth
        End If

        If (Me.BorderStyle And Border.Bottom) = Border.Bottom Then
            height -= Me.BorderWidth
        End If

        If (Me.BorderStyle And Border.Left) = Border.Left Then
            left += Me.BorderWidth
            width -= Me.BorderWidth
        End If

        If (Me.BorderStyle And Border.Right) = Border.Right Then
            width -= Me.BorderWidth
        End If

        If Not m_padding Is Nothing Then
            left += m_padding.Left
            top += m_padding.Top
            width -= m_padding.Horizontal
            height -= m_padding.Vertical
        End If

        Dim imageTag As String

        If Not m_isBlinking Then
            ' Conditions are evaluated only when some exist and a data source is given; otherwise
            ' DefaultIconSK is used, and in the blink phase BlinkIconSK replaces both.
            If m_iconConditions.Count > 0 AndAlso dataSource IsNot Nothing Then
                imageTag = m_iconConditions.EvaluateForTag(dataSource)
            Else
                imageTag = m_defaultIconSK
            End If
        Else
            imageTag = m_blinkIconSK
        End If

        ' Theme mode looks the tag up in the current theme and draws with the theme's transparent
        ' color; file mode treats the tag as a path after PathSubstitution, loads the bitmap on
        ' every draw and disposes it once drawn.
        If Not m_loadImageFromFile Then
            If imageTag.Length > 0 Then
                Dim image As Bitmap = ThemeManager.CurrentTheme.GetImage(imageTag)
                If Not image Is Nothing Then
                    NorlanorDraw.DrawImageAligned(image, Me.ContentAlignment, New Rectangle(left, top, width, height), gx, ThemeManager.CurrentTheme.GetColor("transparent"))
                End If
            End If
        Else
            Dim strImageFile As String = NorlanorCore.Instance.EnvironmentManager.PathSubstitution(imageTag)
            ' An empty path after substitution or a missing file leaves the area blank instead of
            ' throwing.
            If strImageFile.Length > 0 AndAlso File.Exists(strImageFile) Then
                Dim bmpImage As New Bitmap(strImageFile)
                If Not bmpImage Is Nothing Then
                    NorlanorDraw.DrawImageAligned(bmpImage, Me.ContentAlignment, New Rectangle(left, top, width, height), gx)
                    bmpImage.Dispose()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Blink off sets the phase to False; Blink on with no conditions, or with conditions that pass
    ''' EvaluateByLogicalOperator, flips the phase; failing conditions reset it to False. E.g. three
    ''' draws with Blink on and no conditions give True, False, True.
    ''' </summary>
    Private Function CheckBlinking(ByVal dataSource As Object) As Boolean
        Dim blinkingAllowed As Boolean = False

        If Not Me.m_blink Then
            m_isBlinking = False
        Else
            If Me.m_blinkConditions Is Nothing OrElse Me.m_blinkConditions.Count = 0 Then
                blinkingAllowed = True
            Else
                If m_blinkConditions.EvaluateByLogicalOperator(dataSource) Then
                    blinkingAllowed = True
                Else
                    m_isBlinking = False
                End If
            End If
        End If

        If blinkingAllowed Then
            m_isBlinking = Not m_isBlinking
        End If

        Return m_isBlinking
    End Function

    ''' <summary>
    ''' Emits one DI element for the printed report only when DefaultIconSK resolves to an existing
    ''' file, ignoring conditions and blinking. Position and size come from Bounds inset by one
    ''' pixel, e.g. offset (0, 100) and Bounds (10, 5, 40, 30) give x 11, y 106, w 38, h 28; a is
    ''' ContentAlignment as an integer, and a CRLF ends the line.
    ''' </summary>
    Protected Overrides Sub AppendPrintContentXml(ByVal sb As System.Text.StringBuilder, ByRef currentFont As System.Drawing.Font, ByVal offsetX As Integer, ByVal offsetY As Integer, ByVal dataSource As Object)
        Dim left As Integer = offsetX + m_bounds.Left + m_padding.Left
        Dim width As Integer = m_bounds.Width - m_padding.Horizontal
        Dim top As Integer = offsetY + m_bounds.Top + m_padding.Vertical
        Dim height As Integer = m_bounds.Height - m_padding.Vertical

        Dim strImageFile As String = NorlanorCore.Instance.EnvironmentManager.PathSubstitution(m_defaultIconSK)

        If (strImageFile.Length > 0 AndAlso File.Exists(strImageFile)) = True Then
            sb.Append("<DI ")
            sb.Append("n=""")
            sb.Append(strImageFile)
            sb.Append(""" ")
            sb.Append("x=""")
            sb.Append((offsetX + Bounds.Left + 1).ToString)
            sb.Append(""" ")
            sb.Append("y=""")
            sb.Append((offsetY + Bounds.Top + 1).ToString)
            sb.Append(""" ")
            sb.Append("w=""")
            sb.Append((Bounds.Width - 2).ToString)
            sb.Append(""" ")
            sb.Append("h=""")
            sb.Append((Bounds.Height - 2).ToString)
            sb.Append(""" ")
            sb.Append("a=""")
            sb.Append((CType(ContentAlignment, Integer)).ToString)
            sb.Append(""" ")
            sb.Append("/>")
            sb.Append(Chr(13) & Chr(10))
        End If
    End Sub

    ''' <summary>
    ''' Applies the base settings first, then copies icon and blink values; DefaultIconSK goes
    ''' through its property so the icon conditions get the same default tag.
    ''' </summary>
    Friend Overloads Sub ApplyConfig(ByVal config As cIconElement)
        MyBase.ApplyConfig(DirectCast(config, cUIElementBase))
        Me.DefaultIconSK = config.DefaultIconSK
        Me.LoadImageFromFile = config.LoadImageFromFile

        Me.BlinkIconSK = config.BlinkIconSK
        Me.Blink = config.Blink

        If Not config.BlinkConditions Is Nothing Then
            ' The existing logical operator is kept when the config leaves it empty; each
            ' configured condition becomes a new Condition and is appended, without clearing
            ' conditions already present.
            If Not String.IsNullOrEmpty(config.BlinkConditions.LogicalOperator) Then
                Me.BlinkConditions.LogicalOperator = config.BlinkConditions.LogicalOperator
            End If
            For i As Integer = 0 To config.BlinkConditions.ConditionList.Count - 1
                Dim cond As New Condition()
                cond.ApplyConfig(DirectCast(config.BlinkConditions.ConditionList(i), cCondition))
                Me.BlinkConditions.Add(cond)
            Next
        End If

        ' This early Return ends the method, so any step added below runs only when IconConditions
        ' is configured.
        If config.IconConditions Is Nothing Then Return

        For i As Integer = 0 To config.IconConditions.ConditionList.Count - 1
            Dim cond As New Condition()
            cond.ApplyConfig(DirectCast(config.IconConditions.ConditionList(i), cCondition))
            Me.IconConditions.Add(cond)
        Next
    End Sub
#End Region
End Class

#Region "Configurable Settings Classes"
Namespace Config
    Public Class cRangeValidator
        Inherits cValidatorBase

        ''' <summary>
        ''' Range bounds are kept as strings from the MinValue and MaxValue attributes; ToValidator
        ''' builds a RangeValidator and lets it read these values through ApplyConfig.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute("MinValue")> Public MinValue As String
        <System.Xml.Serialization.XmlAttributeAttribute("MaxValue")> Public MaxValue As String

        Public Overrides Function ToValidator() As ValidatorBase
            Dim Validator As New RangeValidator
            Validator.ApplyConfig(Me)
            Return Validator
        End Function

        Public Sub New()
            MyBase.New()
        End Sub
    End Class

    Public Class cMultiDataElement
        Inherits cTextElementBase

        Private m_elementDataSources As cElementDataSources

        <System.Xml.Serialization.XmlAttributeAttribute("FormatStringRK")> Public FormatStringRK As String
        <System.Xml.Serialization.XmlAttributeAttribute("URL")> Public URL As String
        <System.Xml.Serialization.XmlAttributeAttribute("LaunchBrowser")> Public LaunchBrowser As Boolean

        <System.Xml.Serialization.XmlElementAttribute("ElementDataSources")> _
          Public Property ElementDataSources() As cElementDataSources
            Get
                Return Me.m_elementDataSources
            End Get
            Set(ByVal value As cElementDataSources)
                Me.m_elementDataSources = value
            End Set
        End Property

        Public Sub New()
            MyBase.New()
            ' Creates an empty ElementDataSources so a new element holds a list even before any
            ' XML sets it.
            Me.m_elementDataSources = New cElementDataSources
        End Sub

        ''' <summary>
        ''' Creates a fresh MultiDataElement and lets its ApplyConfig read these settings; each call
        ''' returns a new element.
        ''' </summary>
        Public Overrides Function ToElement() As UIElementBase
            Dim Element As New MultiDataElement
            Element.ApplyConfig(Me)
            Return Element
        End Function
    End Class

    Public Class cListFilterElement
        Inherits cTextElementBase

        Private m_filterSets As cFilterSets

        <System.Xml.Serialization.XmlElementAttribute("FilterSets")> _
        Public Property FilterSets() As cFilterSets
            Get
                Return Me.m_filterSets
            End Get
            Set(ByVal value As cFilterSets)
                Me.m_filterSets = value
            End Set
        End Property

        Public Sub New()
            MyBase.New()
            ' Starts with an empty cFilterSets, so FilterSets is not Nothing on a newly built
            ' element.
            Me.m_filterSets = New cFilterSets
        End Sub

        Public Overrides Function ToElement() As UIElementBase
            Dim Element As New ListFilterElement
            Element.ApplyConfig(Me)
            Return Element
        End Function
    End Class

    Public Class cElementDataSources
        Private m_elementDataSourceList As List(Of cElementDataSource)

        Public Sub New()
            m_elementDataSourceList = New List(Of cElementDataSource)
        End Sub

        ''' <summary>
        ''' Each ElementData child element becomes one cElementDataSource in this list.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("ElementData", GetType(cElementDataSource))> _
          Public Property ElementDataSourceList() As List(Of cElementDataSource)
            Get
                Return Me.m_elementDataSourceList
            End Get
            Set(ByVal value As List(Of cElementDataSource))
                Me.m_elementDataSourceList = value
            End Set
        End Property
    End Class
End Namespace
#End Region

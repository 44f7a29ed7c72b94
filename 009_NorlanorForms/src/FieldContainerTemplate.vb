' Holds the template for one area type, such as a header, data row, footer or panel. It keeps the
' area's size, its field elements, and a set of theme color keys from which it builds a back
' brush, a selected-back brush and a focus pen. ApplyConfig fills the size and fields from an area
' config. ApplyTheme resolves the keys through the current theme, passes its default keys and
' colors down to each field, and then lets each field theme itself. ApplyCulture forwards to the
' fields that use culture, and Dispose releases the brushes, pen and fields, all of which belong
' to the template.
Imports Norlanor

Public Class FieldContainerTemplate
    Implements IDisposable
    Private m_areaType As AreaType
    Public Property AreaType() As AreaType
        Get
            Return m_areaType
        End Get
        Set(ByVal Value As AreaType)
            m_areaType = Value
        End Set
    End Property

    ''' <summary>
    ''' Starts empty; ApplyConfig appends to it, and Dispose(True) disposes every element in it,
    ''' clears it and then sets it to Nothing.
    ''' </summary>
    Private m_fields As New ElementCollection
    Public Property Fields() As ElementCollection
        Get
            Return m_fields
        End Get
        Set(ByVal Value As ElementCollection)
            m_fields = Value
        End Set
    End Property

    Private m_width As Integer
    Public Property Width() As Integer
        Get
            Return m_width
        End Get
        Set(ByVal Value As Integer)
            m_width = Value
        End Set
    End Property

    Private m_height As Integer
    Public Property Height() As Integer
        Get
            Return m_height
        End Get
        Set(ByVal Value As Integer)
            m_height = Value
        End Set
    End Property

#Region " Color Keys Set by UIPanelInfo "
    ''' <summary>
    ''' Each key is looked up through ThemeManager.CurrentTheme in ApplyTheme; the constructors
    ''' assign the defaults, and the area-type constructor overrides the fore, back and border keys.
    ''' </summary>
    Private m_ForeColorSK As String
    Public Property ForeColorSK() As String
        Get
            Return m_ForeColorSK
        End Get
        Set(ByVal Value As String)
            m_ForeColorSK = Value
        End Set
    End Property
    Private m_ForeColorSelectedSK As String
    Public Property ForeColorSelectedSK() As String
        Get
            Return m_ForeColorSelectedSK
        End Get
        Set(ByVal Value As String)
            m_ForeColorSelectedSK = Value
        End Set
    End Property

    Private m_BackColorSK As String
    Public Property BackColorSK() As String
        Get
            Return m_BackColorSK
        End Get
        Set(ByVal Value As String)
            m_BackColorSK = Value
        End Set
    End Property
    Private m_BackColorSelectedSK As String
    Public Property BackColorSelectedSK() As String
        Get
            Return m_BackColorSelectedSK
        End Get
        Set(ByVal Value As String)
            m_BackColorSelectedSK = Value
        End Set
    End Property

    Private m_BorderColorSK As String
    Public Property BorderColorSK() As String
        Get
            Return m_BorderColorSK
        End Get
        Set(ByVal Value As String)
            m_BorderColorSK = Value
        End Set
    End Property

    Private m_FocusColorSK As String
    Public Property FocusColorSK() As String
        Get
            Return m_FocusColorSK
        End Get
        Set(ByVal Value As String)
            m_FocusColorSK = Value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' These drawing objects start with fixed colors (white, gray, gold) and get theme colors only
    ''' once ApplyTheme runs; the template owns them and Dispose(True) releases them.
    ''' </summary>
    Private m_BackBrush As New SolidBrush(System.Drawing.Color.White)
    Public ReadOnly Property BackBrush() As SolidBrush
        Get
            Return m_BackBrush
        End Get
    End Property
    Private m_BackSelectedBrush As New SolidBrush(System.Drawing.Color.Gray)
    Public ReadOnly Property BackSelectedBrush() As SolidBrush
        Get
            Return m_BackSelectedBrush
        End Get
    End Property

    Private m_FocusPen As New System.Drawing.Pen(System.Drawing.Color.Gold)
    Public ReadOnly Property FocusPen() As System.Drawing.Pen
        Get
            Return m_FocusPen
        End Get
    End Property

    ''' <summary>
    ''' Sets the general screen-level keys used when no area type is given; the area-type
    ''' constructor runs this first and then overrides some of them.
    ''' </summary>
    Public Sub New()
        m_BackColorSK = "screen.body.back"
        m_ForeColorSK = "screen.body.text"
        m_BackColorSelectedSK = "list.data.back.selected"
        m_ForeColorSelectedSK = "list.data.text.selected"
        m_FocusColorSK = "focus"
        m_BorderColorSK = "border"
    End Sub

    Public Sub New(ByVal areaType As AreaType)
        Me.New()

        m_areaType = areaType
        ' Only the fore, back and border keys change per area; the selected colors and the focus
        ' key keep the defaults from New(). A type not listed, such as Panel, keeps the
        ' screen.body keys.
        Select Case m_areaType
            Case AreaType.Header
                m_ForeColorSK = "list.header.text"
                m_BackColorSK = "list.header.back"
                m_BorderColorSK = "list.header.border"
            Case AreaType.GroupHeader
                m_ForeColorSK = "list.groupheader.text"
                m_BackColorSK = "list.groupheader.back"
                m_BorderColorSK = "list.groupheader.border"
            Case AreaType.DataRow
                m_ForeColorSK = "list.data.text"
                m_BackColorSK = "list.data.back"
                m_BorderColorSK = "list.data.border"
            Case AreaType.GroupFooter
                m_ForeColorSK = "list.groupfooter.text"
                m_BackColorSK = "list.groupfooter.back"
                m_BorderColorSK = "list.groupfooter.border"
            Case AreaType.Footer
                m_ForeColorSK = "list.footer.text"
                m_BackColorSK = "list.footer.back"
                m_BorderColorSK = "list.footer.border"
        End Select
    End Sub

    ''' <summary>
    ''' Takes the finalizer path: with disposing False, Dispose(Boolean) touches none of the
    ''' brushes, the pen or the fields.
    ''' </summary>
    Protected Overrides Sub Finalize()
        Try
            Dispose(False)
        Catch e As Exception
            Throw New Exception("Error in FieldContainerTemplate.Finalize - See Inner Exception for details.", e)
        End Try
    End Sub

    ''' <summary>
    ''' Width is raised to the caller's minimum, so config width 80 with defaultWidth 120 gives 120,
    ''' while 150 stays 150; Height is taken unchanged.
    ''' </summary>
    Friend Sub ApplyConfig(ByVal config As Config.cArea, ByVal defaultWidth As Integer)

        Me.Width = config.Width
        If (Me.Width < defaultWidth) Then
            Me.Width = defaultWidth
        End If

        Me.Height = config.Height

        ' Elements are appended without clearing Fields first, so each call adds the config's
        ' elements after any already present; a Nothing list leaves Fields as it is.
        If Not config.UIElementList Is Nothing Then
            Dim i As Integer
            For i = 0 To config.UIElementList.Count - 1
                Me.Fields.Add(config.UIElementList(i).ToElement())
            Next
        End If

    End Sub

#Region " IDisposable Support "
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub

    ''' <summary>
    ''' SuppressFinalize sits in Finally so that, after an explicit Dispose, the finalizer is
    ''' skipped even when releasing a field throws.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                m_BackBrush.Dispose()
                m_BackSelectedBrush.Dispose()
                m_FocusPen.Dispose()
                If Not (m_fields Is Nothing) Then
                    Dim field As UIElementBase
                    For Each field In m_fields
                        field.Dispose()
                    Next
                    m_fields.Clear()
                    m_fields = Nothing
                End If
            End If
        Catch e As Exception
            If disposing Then
                Throw New Exception("Error in FieldContainertemplate.Dispose - See Inner Exception for details.", e)
            Else
                Throw e
            End If
        Finally
            If disposing Then
                GC.SuppressFinalize(Me)
            End If
        End Try
    End Sub
#End Region

    Public Sub ApplyCulture()

        Dim field As UIElementBase

        Try
            For Each field In m_fields
                If (TypeOf (field) Is ICultureUser) Then
                    CType(field, ICultureUser).ApplyCulture()
                End If
            Next
        Finally
        End Try

    End Sub

    ''' <summary>
    ''' Resolves the container's own colors first, then walks the fields by index; it reads
    ''' m_fields, which Dispose(True) sets to Nothing.
    ''' </summary>
    Public Sub ApplyTheme()
        Dim bc As Drawing.Color = ThemeManager.CurrentTheme.GetColor(m_BorderColorSK)
        Dim fc As Drawing.Color = ThemeManager.CurrentTheme.GetColor(m_FocusColorSK)
        Dim fore As Drawing.Color = ThemeManager.CurrentTheme.GetColor(m_ForeColorSK)
        m_BackBrush.Color = ThemeManager.CurrentTheme.GetColor(m_BackColorSK)
        m_BackSelectedBrush.Color = ThemeManager.CurrentTheme.GetColor(m_BackColorSelectedSK)
        m_FocusPen.Color = fc

        Dim i As Integer
        For i = 0 To m_fields.Count - 1
            Dim field As UIElementBase = m_fields(i)
            ' Every area type except Panel marks its fields as being in a grid.
            field.IsInGrid = Not (m_areaType = AreaType.Panel)
            ' Container keys only fill in empty per-field keys, so a key set on the field itself
            ' always wins.
            If (String.IsNullOrEmpty(field.BorderColorSK)) Then
                field.BorderColorSK = m_BorderColorSK
            End If
            If (String.IsNullOrEmpty(field.FocusColorSK)) Then
                field.FocusColorSK = m_FocusColorSK
            End If
            ' Color fields if weren't set specifically
            If (TypeOf (field) Is TextElementBase) Then
                Dim text As TextElementBase = CType(field, TextElementBase)
                ' A text field's own ForeColorSK takes precedence over the container's fore color;
                ' its font is replaced only when FontSK is set, and otherwise the current font
                ' stays.
                text.ForeColor = If(String.IsNullOrEmpty(text.ForeColorSK), fore, ThemeManager.CurrentTheme.GetColor(text.ForeColorSK))
                If Not String.IsNullOrEmpty(text.FontSK) Then
                    text.Font = ThemeManager.CurrentTheme.GetFont(text.FontSK)
                End If
            End If

            ' Runs last, after the border and focus keys and the text colors above have been
            ' assigned.
            field.ApplyTheme()

        Next
    End Sub


End Class

' Holds a print report deserialized from XML and paints it onto a Graphics at a chosen zoom. The
' XML carries the page size, printer DPI and a flat, ordered command list in which font changes
' precede the text they apply to. Initialize must run after deserializing. It walks that list,
' builds one Font per distinct font key, gives each text command the font in effect at its
' position, and collects the drawable commands in order. Draw clears the surface and paints only
' commands whose zoomed bounds overlap the visible window, while ClearCachedGraphics forwards to
' each drawable command.
Imports System.Xml.Serialization

<XmlType("Report")> _
Public Class PrintReport

    Private m_name As String
    Private m_version As String
    Private m_generated As String
    Private m_width As Integer
    Private m_height As Integer
    Private m_printerDpi As Integer
    ''' <summary>
    ''' Filled by XmlSerializer in document order, with element names DL, DI, F and DT mapped to
    ''' their command types.
    ''' </summary>
    Private m_AllCommands As New ArrayList
    ''' <summary>
    ''' Built by Initialize and never cleared, so calling Initialize again appends every drawable
    ''' command a second time.
    ''' </summary>
    Private m_DrawCommands As New List(Of PrintCommandObject)

    <XmlAttribute("name")> _
    Public Property Name() As String
        Get
            Return m_name
        End Get
        Set(ByVal value As String)
            m_name = value
        End Set
    End Property

    <XmlAttribute("version")> _
    Public Property Version() As String
        Get
            Return m_version
        End Get
        Set(ByVal value As String)
            m_version = value
        End Set
    End Property

    <XmlAttribute("generated")> _
    Public Property Generated() As String
        Get
            Return m_generated
        End Get
        Set(ByVal value As String)
            m_generated = value
        End Set
    End Property

    <XmlAttribute("width")> _
    Public Property Width() As Integer
        Get
            Return m_width
        End Get
        Set(ByVal value As Integer)
            m_width = value
        End Set
    End Property

    <XmlAttribute("height")> _
    Public Property Height() As Integer
        Get
            Return m_height
        End Get
        Set(ByVal value As Integer)
            m_height = value
        End Set
    End Property

    <XmlAttribute("printerDPI")> _
    Public Property PrinterDpi() As Integer
        Get
            Return m_printerDpi
        End Get
        Set(ByVal value As Integer)
            m_printerDpi = value
        End Set
    End Property

    <XmlElement(Type:=GetType(DrawLineCommand), ElementName:="DL"), _
    XmlElement(Type:=GetType(DrawImageCommand), ElementName:="DI"), _
    XmlElement(Type:=GetType(ChangeFontCommand), ElementName:="F"), _
    XmlElement(Type:=GetType(DrawTextCommand), ElementName:="DT")> _
    Public Property AllCommands() As ArrayList
        Get
            Return m_AllCommands
        End Get
        Set(ByVal value As ArrayList)
            m_AllCommands = value
        End Set
    End Property

    Public Sub Initialize()
        Dim cf As Font = Nothing
        Dim fc As New Hashtable
        Try
            For Each c As Object In m_AllCommands
                If TypeOf c Is ChangeFontCommand Then
                    Dim f As ChangeFontCommand = CType(c, ChangeFontCommand)
                    ' Fonts are cached by key, so repeated changes to the same key reuse one Font
                    ' object.
                    If Not fc.Contains(f.FontKey) Then fc.Add(f.FontKey, f.ToFont)
                    ' This font stays current for every following text command until the next font
                    ' change.
                    cf = CType(fc(f.FontKey), Font)
                ElseIf TypeOf c Is DrawTextCommand Then
                    Dim t As DrawTextCommand = CType(c, DrawTextCommand)
                    ' Text that appears before any font change receives Nothing as its font.
                    t.Font = cf
                    m_DrawCommands.Add(t)
                Else
                    m_DrawCommands.Add(CType(c, PrintCommandObject))
                End If
            Next
        Finally
        End Try
        ' Only the lookup table is emptied; the Fonts remain referenced by the text commands.
        fc.Clear()
    End Sub

    Public Sub Draw(ByVal gx As Graphics, ByVal zoomFactor As Single, ByVal offsetX As Integer, ByVal offsetY As Integer, ByVal width As Integer, ByVal height As Integer, ByVal backcolor As Color, ByVal forecolor As Color)
        ' Offsets are scroll shifts applied as negatives, so offsetX -100 and offsetY -50 with a
        ' 300x200 area give a window from (100,50) to (400,250) in zoomed coordinates.
        Dim visibleBounds As New Rectangle(offsetX * -1, offsetY * -1, width, height)
        gx.Clear(backcolor)
        For Each p As PrintCommandObject In m_DrawCommands
            ' Bounds are scaled before testing; X 200 and Width 50 at zoom 1.5 become X 300 and
            ' Width 75, which overlap that window.
            Dim zoomBounds As New Rectangle(CInt(p.Bounds.X * zoomFactor), CInt(p.Bounds.Y * zoomFactor), CInt(p.Bounds.Width * zoomFactor), CInt(p.Bounds.Height * zoomFactor))
            If visibleBounds.IntersectsWith(zoomBounds) Then p.Draw(gx, zoomFactor, offsetX, offsetY)
        Next
    End Sub

    Public Sub ClearCachedGraphics()
        ' Returns at once before Initialize has filled the draw list.
        If m_DrawCommands Is Nothing OrElse m_DrawCommands.Count <= 0 Then Return
        For Each p As PrintCommandObject In m_DrawCommands
            p.ClearGraphics()
        Next
    End Sub

End Class

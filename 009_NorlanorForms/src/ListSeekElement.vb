' Draws a single-line search field with themed edit colours, the text from its own Text property,
' and a search icon at the top right. OnPreDraw sets the brush colours from the theme before
' OnDrawContent runs. OnDrawContent picks the icon and records its width. It then shrinks the
' bounds by borders and padding and draws the text in the space left of the icon. ApplyConfig
' copies the edit mask, property name, icon key and wildcard flags from a config object.
Imports System.Xml.Serialization
Imports System.Drawing
Imports System.ComponentModel
Imports System.Runtime.InteropServices

Public Class ListSeekElement
    Inherits TextElementBase

    ''' <summary>
    ''' Text shown in the field; GetTextFromData returns it whatever data source is passed.
    ''' </summary>
    Public Property Text() As String
        Get
            Return m_text
        End Get
        Set(ByVal value As String)
            m_text = value
        End Set
    End Property
    Private m_text As String = ""
    ''' <summary>
    ''' Width of the icon used in the last draw, and 0 until OnDrawContent has run once; it sets how
    ''' much of the field is kept free of text.
    ''' </summary>
    Private m_IconWidth As Integer

    Public ReadOnly Property IconWidth() As Integer
        Get
            Return m_IconWidth
        End Get
    End Property

    ''' <summary>
    ''' Theme image key for the icon. When it is empty, or the theme returns no image for it, a
    ''' built-in search image chosen by the element's height is used instead.
    ''' </summary>
    Public Property IconSK() As String
        Get
            Return m_iconSK
        End Get
        Set(ByVal value As String)
            m_iconSK = value
        End Set
    End Property
    Private m_iconSK As String = String.Empty


    Public Property EditMask() As EditMask
        Get
            Return m_editMask
        End Get
        Set(ByVal value As EditMask)
            m_editMask = value
        End Set
    End Property
    Private m_editMask As EditMask = EditMask.None

    Public Property PropertyName() As String
        Get
            Return m_propertyName
        End Get
        Set(ByVal value As String)
            m_propertyName = value
        End Set
    End Property
    Private m_propertyName As String = ""

    Public Property AutoWildcardStart() As Boolean
        Get
            Return m_AutoWildcardStart
        End Get
        Set(ByVal value As Boolean)
            m_AutoWildcardStart = value
        End Set
    End Property
    Private m_AutoWildcardStart As Boolean

    Public Property AutoWildcardEnd() As Boolean
        Get
            Return m_AutoWildcardEnd
        End Get
        Set(ByVal value As Boolean)
            m_AutoWildcardEnd = value
        End Set
    End Property
    Private m_AutoWildcardEnd As Boolean

    Public Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' Errors while disposing are wrapped when called from Dispose and rethrown as they are from
    ''' the finalizer. The base class is disposed in Finally either way, and finalization is
    ''' suppressed after an explicit dispose.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)

        Try
            If disposing Then

            End If
        Catch ex As Exception
            If disposing = False Then
                Throw ex
            Else
                Throw New Exception("Error in SeekElement.Dispose - See Inner Exception for details.", ex)
            End If
        Finally
            MyBase.Dispose(disposing)
            If disposing Then
                GC.SuppressFinalize(CType(Me, Object))
            End If
        End Try

    End Sub
    Protected Overrides Sub Finalize()
        Try
            Me.Dispose(False)
        Catch ex As Exception
            Throw New Exception("Error in SeekElement.Finalize - See Inner Exception for details.", ex)
        End Try

    End Sub

    ''' <summary>
    ''' The dataSource argument is ignored, so the shown text does not depend on the data passed in.
    ''' </summary>
    Friend Overrides Function GetTextFromData(ByVal dataSource As Object) As String
        Return m_text
    End Function
    ''' <summary>
    ''' The colours are set after the base step, so they replace whatever it sets. s_foreBrush is
    ''' shared on TextElementBase, so the colour stays in force until another element changes it.
    ''' </summary>
    Protected Overrides Sub OnPreDraw(ByVal gx As System.Drawing.Graphics, ByVal offsetX As Integer, ByVal offsetY As Integer, ByVal dataSource As Object)
        MyBase.OnPreDraw(gx, offsetX, offsetY, dataSource)
        s_backBrush.Color = ThemeManager.CurrentTheme.GetColor("edit.back")
        TextElementBase.s_foreBrush.Color = ThemeManager.CurrentTheme.GetColor("edit.text")
    End Sub
    Protected Overrides Sub OnDrawContent(ByVal gx As System.Drawing.Graphics, ByVal offsetX As Integer, ByVal offsetY As Integer, ByVal dataSource As Object)
        Dim img As Bitmap = Nothing
        Dim ownsImg As Boolean = False
        If Not String.IsNullOrEmpty(m_iconSK) Then
            img = ThemeManager.CurrentTheme.GetImage(m_iconSK)
        End If
        ' This is the fallback when there is no theme image, and the step comes from the bounds
        ' height: a height of 30 is under 34 and gets search_24. Only these fallback images are
        ' disposed after drawing.
        If img Is Nothing Then
            ownsImg = True
            Dim elementBounds As Rectangle = Me.Bounds
            If elementBounds.Height < 22 Then
                img = My.Resources.search_16
            ElseIf elementBounds.Height < 34 Then
                img = My.Resources.search_24
            ElseIf elementBounds.Height < 50 Then
                img = My.Resources.search_32
            Else
                img = My.Resources.search_48


            End If
        End If
        m_IconWidth = img.Width

        ' Each border side that is present moves that content edge inward by BorderWidth + 1. With
        ' BorderWidth 1 and both top and bottom borders, y moves down 2 and the height shrinks by
        ' 4.
        Dim x As Integer = (offsetX + m_bounds.Left)
        Dim wFields As Integer = m_bounds.Width
        Dim y As Integer = (offsetY + m_bounds.Top)
        Dim hField As Integer = m_bounds.Height

        If (Border.Top And Me.BorderStyle) = Border.Top Then
            y = y + (Me.BorderWidth + 1)
            hField = hField - (Me.BorderWidth + 1)
        End If

        If (Border.Bottom And Me.BorderStyle) = Border.Bottom Then
            hField = hField - (Me.BorderWidth + 1)
        End If

        If (Border.Left And Me.BorderStyle) = Border.Left Then
            x = x + (Me.BorderWidth + 1)
            wFields = wFields - (Me.BorderWidth + 1)
        End If

        If (Border.Right And Me.BorderStyle) = Border.Right Then
            wFields = wFields - (Me.BorderWidth + 1)
        End If

        If Not m_padding Is Nothing Then
            x += m_padding.Left
            y += m_padding.Top
            wFields -= m_padding.Horizontal
            hField -= m_padding.Vertical
        End If
        ' The text width leaves room for the icon plus a scaled 6-pixel gap: a 200-pixel content
        ' width with a 24-pixel icon at scale 1 leaves 170.
        Dim iWidth As Integer = wFields - Me.m_IconWidth - NorlanorDraw.ScaleCoordinate(6)
        Dim txt As String = Me.GetTextFromData(dataSource)

        ' Empty text skips the text call, but the icon is still drawn.
        If Not String.IsNullOrEmpty(txt) Then

            NorlanorDraw.DrawStringAligned(txt, m_font, TextElementBase.s_foreBrush, Me.ContentAlignment, New Rectangle(x, y, iWidth, hField), gx, (m_wordWrap <> 0))


        End If


        ' The icon is placed against the element's full bounds, not the area reduced by borders
        ' and padding. It sits top-right, 2 scaled pixels down, with the right and bottom edges
        ' pulled in by 3 scaled pixels. Pixels matching the theme's "transparent" colour are not
        ' drawn.
        NorlanorDraw.DrawImageAligned(img, Alignment.TopRight, New Rectangle(Me.Bounds.X + offsetX, Me.Bounds.Y + offsetY + NorlanorDraw.ScaleCoordinate(2), Me.Bounds.Width - NorlanorDraw.ScaleCoordinate(3), Me.Bounds.Height - NorlanorDraw.ScaleCoordinate(3)), gx, ThemeManager.CurrentTheme.GetColor("transparent"))
        If ownsImg Then
            img.Dispose()
        End If


    End Sub
    ''' <summary>
    ''' Shadows the base ApplyConfig, so it runs only when called through this type; the base
    ''' settings are applied first. An empty icon key in the config keeps the current IconSK.
    ''' </summary>
    Friend Shadows Sub ApplyConfig(ByVal config As Norlanor.Forms.Config.cListSeekElement)
        MyBase.ApplyConfig(config)
        Me.EditMask = CType(config.EditMask, EditMask)
        Me.PropertyName = config.PropertyName
        If Not String.IsNullOrEmpty(config.IconSK) Then
            Me.IconSK = config.IconSK
        End If
        Me.AutoWildcardStart = config.AutoWildCardStart
        Me.AutoWildcardEnd = config.AutoWildCardEnd
    End Sub

End Class

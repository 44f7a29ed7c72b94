' Draws a text value taken from a data source into a bordered, padded rectangle, either as aligned
' text or as a Code 39 barcode, and can also write the same content as print XML. Drawing runs in
' two steps: OnPreDraw loads the element's fore color into a brush shared by all instances, then
' OnDrawContent shrinks the bounds by borders and padding, fetches the text, lets GettingText
' handlers rewrite it and passes it to the text or barcode renderer. The barcode paths build, on
' first use, a shared table that maps each allowed character to a pattern of narrow and wide bars
' and spaces. ApplyConfig stores theme keys for font and color, and ApplyTheme turns them into
' actual values.
Imports System.Drawing
Imports System.Text

Public MustInherit Class TextElementBase
    Inherits UIElementBase

    ''' <summary>
    ''' Text is passed ByRef so a handler can replace or blank the value before it is measured or
    ''' drawn; the data source is passed along for any lookups the handler needs.
    ''' </summary>
    Public Delegate Sub GettingTextEventHandler(ByVal sender As Object, ByRef text As String, ByVal dataSource As Object)
    Public Event GettingText As GettingTextEventHandler
    ''' <summary>
    ''' One brush is shared by every instance and its color is overwritten in OnPreDraw, so drawing
    ''' relies on OnPreDraw running before OnDrawContent for the same element.
    ''' </summary>
    Protected Shared s_foreBrush As New SolidBrush(Color.Black)

    ''' <summary>
    ''' Starts as "UNKNOWN" rather than empty, so ApplyTheme looks up a theme font even when no key
    ''' was configured.
    ''' </summary>
    Private m_fontSK As String = "UNKNOWN"
    Protected m_font As Font
    Private m_foreColorSK As String = String.Empty
    Protected m_wordWrap As Boolean
    ''' <summary>
    ''' Built on first barcode use by InitializeCode39Translations. Keys are single uppercase
    ''' characters; in each value, b and B mark narrow and wide bars and w and W mark narrow and
    ''' wide spaces.
    ''' </summary>
    Protected Shared s_Code39Translations As Hashtable
    Public Sub New()
        ' Placeholder font, used until a font is assigned or ApplyTheme replaces it with a theme
        ' font.
        m_font = New Font(FontFamily.GenericSansSerif, 8, FontStyle.Italic)
    End Sub

    ''' <summary>
    ''' Runs the non-disposing cleanup path when the object was never disposed explicitly.
    ''' </summary>
    Protected Overrides Sub Finalize()
        Try
            Dispose(False)
        Catch ex As Exception
            Throw New System.Exception("Error in TextElementBase.Finalize - See Inner Exception for details.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' On explicit disposal only the font reference is dropped; the Font object itself is not
    ''' disposed here. The Finally block runs the base cleanup in every case and suppresses
    ''' finalization only after an explicit Dispose.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing = True Then
                m_font = Nothing
            End If
        Catch ex As Exception
            If (disposing = True) Then
                Throw New System.Exception("Error in TextElementBase.Dispose - See Inner Exception for details.", ex)
            Else
                Throw ex
            End If
        Finally
            MyBase.Dispose(disposing)
            If (disposing = True) Then GC.SuppressFinalize(Me)
        End Try
    End Sub


    Public Property WordWrap() As Boolean
        Get
            Return m_wordWrap
        End Get
        Set(ByVal value As Boolean)
            m_wordWrap = value
        End Set
    End Property

    Private m_foreColor As Color
    Public Property ForeColor() As Color
        Get
            Return m_foreColor
        End Get
        Set(ByVal value As Color)
            m_foreColor = value
        End Set
    End Property

    Public Property Font() As Font
        Get
            Return m_font
        End Get
        Set(ByVal value As Font)
            m_font = value
        End Set
    End Property

    Public Overridable Property FontSK() As String
        Get
            Return m_fontSK
        End Get
        Set(ByVal value As String)
            m_fontSK = value
        End Set
    End Property

    Public Overridable Property ForeColorSK() As String
        Get
            Return m_foreColorSK
        End Get
        Set(ByVal value As String)
            m_foreColorSK = value
        End Set
    End Property

    Private m_isBarcode As Boolean
    Public Property IsBarcode() As Boolean
        Get
            Return m_isBarcode
        End Get
        Set(ByVal value As Boolean)
            m_isBarcode = value
        End Set
    End Property

    Private m_barcodeSymbology As String
    Public Property BarcodeSymbology() As String
        Get
            Return m_barcodeSymbology
        End Get
        Set(ByVal value As String)
            m_barcodeSymbology = value
        End Set
    End Property

    ''' <summary>
    ''' Copies this element's color into the shared brush just before content drawing, because the
    ''' brush does not belong to any one element.
    ''' </summary>
    Protected Overrides Sub OnPreDraw(ByVal gx As System.Drawing.Graphics, ByVal offsetX As Integer, ByVal offsetY As Integer, ByVal dataSource As Object)
        MyBase.OnPreDraw(gx, offsetX, offsetY, dataSource)
        s_foreBrush.Color = m_foreColor
    End Sub

    Protected Overrides Sub OnDrawContent(ByVal gx As System.Drawing.Graphics, ByVal offsetX As Integer, ByVal offsetY As Integer, ByVal dataSource As Object)
        ' Starts from the element bounds shifted by the parent offset, then shrinks inward for
        ' borders and padding.
        Dim x As Integer = (offsetX + m_bounds.Left)
        Dim w As Integer = m_bounds.Width
        Dim y As Integer = (offsetY + m_bounds.Top)
        Dim h As Integer = m_bounds.Height

        'dispose of the border
        If (BorderStyle And Border.Top) = Border.Top Then
            ' Each enabled side gives up BorderWidth plus one pixel. With BorderWidth 2 and Top
            ' and Left set, x and y move by 3 and w and h shrink by 3; Bottom and Right only
            ' shrink the size.
            y += (BorderWidth + 1)
            h -= (BorderWidth + 1)
        End If
        If (BorderStyle And Border.Bottom) = Border.Bottom Then
            h -= (BorderWidth + 1)
        End If
        If (BorderStyle And Border.Left) = Border.Left Then
            x += (BorderWidth + 1)
            w -= (BorderWidth + 1)
        End If
        If (BorderStyle And Border.Right) = Border.Right Then
            w -= (BorderWidth + 1)
        End If

        'modify for padding
        If Not m_padding Is Nothing Then
            ' Padding is applied after the borders, so it is measured from the inside of the
            ' border line.
            x += m_padding.Left
            y += m_padding.Top
            w -= m_padding.Horizontal
            h -= m_padding.Vertical
        End If

        'get text from data source
        Dim text As String = GetTextFromData(dataSource)
        ' Handlers see the data-source text first and may swap it. An empty or Nothing result
        ' after the event skips drawing entirely.
        RaiseEvent GettingText(Me, text, dataSource)

        If String.IsNullOrEmpty(text) Then Return

        ' Barcode mode ignores the font, fore color and word wrap; only the rectangle, symbology
        ' and alignment reach the renderer.
        If IsBarcode Then
            TextElementBase.RenderBarcode(gx, text, New Rectangle(x, y, w, h), BarcodeSymbology, ContentAlignment)
        Else
            NorlanorDraw.DrawStringAligned(text, m_font, s_foreBrush, ContentAlignment, New Rectangle(x, y, w, h), gx, m_wordWrap)
        End If
    End Sub

    Private Shared Sub RenderBarcode(ByVal gx As System.Drawing.Graphics, ByVal text As String, ByVal r As Rectangle, ByVal barcodeSymbology As String, ByVal contentAlignment As Alignment)
        ' BarcodeSymbology may be Nothing when IsBarcode is set; ToLower is called only when
        ' it is set. Both branches render Code 39.
        If (barcodeSymbology IsNot Nothing AndAlso barcodeSymbology.ToLower = "code39") Then
            RenderCode39(gx, text, r, contentAlignment)
        Else
            RenderCode39(gx, text, r, contentAlignment)
        End If
    End Sub

    ''' <summary>
    ''' The width budget allows 15 units per character, which is what six narrow one-unit elements
    ''' plus three wide three-unit elements take. It adds a one-unit gap between characters and 20
    ''' more units for ten-unit margins on both sides. The unit is the whole number of pixels that
    ''' fits this budget into the rectangle, and the leftover pixels are used for centering or right
    ''' alignment.
    ''' </summary>
    Private Shared Sub RenderCode39(ByVal gx As System.Drawing.Graphics, ByVal text As String, ByVal r As Rectangle, ByVal contentAlignment As Alignment)
        If s_Code39Translations Is Nothing Then
            InitializeCode39Translations()
        End If

        Dim barBrush As New SolidBrush(Color.Black)
        Dim spaceBrush As New SolidBrush(Color.White)
        ' Asterisks in the data are stripped because the asterisk pattern serves as the start and
        ' stop character around the text.
        Dim barcodeText As String = "*" + text.Replace("*", "") + "*"

        Dim lineHeight As Integer = r.Height
        ' Example: text "AB" becomes "*AB*", 4 characters, so the budget is 4*15 + 3 gaps + 20 =
        ' 83 units. In a 200-pixel rectangle unitWidth is Floor(200/83) = 2, wide elements are 6
        ' pixels and 200 - 166 = 34 pixels are left over.
        Dim barcodeWidth As Integer = ((barcodeText.Length * 15) + (barcodeText.Length - 1) + 20)
        Dim unitWidth As Integer = Math.Floor(r.Width / barcodeWidth)
        Dim wideWidth As Integer = unitWidth * 3

        gx.FillRectangle(spaceBrush, r)

        Dim leftBarPadding As Integer = r.Width - (barcodeWidth * unitWidth)
        Dim xnext As Integer

        ' Continuing the example, centered alignment starts the first bar at r.X + 20 + 17, right
        ' alignment at r.X + 20 + 34, and any other alignment at r.X + 20.
        Select Case (contentAlignment)
            Case Alignment.BottomCenter, Alignment.MidCenter, Alignment.TopCenter
                xnext = r.X + (10 * unitWidth) + (leftBarPadding \ 2)
            Case Alignment.BottomRight, Alignment.MidRight, Alignment.TopRight
                xnext = r.X + (10 * unitWidth) + (leftBarPadding)
            Case Else
                xnext = r.X + (10 * unitWidth)
        End Select

        ' A character with no table entry, such as "#", draws nothing and adds no gap, yet it was
        ' counted in barcodeWidth, so the drawn bars come out shorter than the computed width.
        For ixCode As Integer = 0 To barcodeText.Length - 1
            ' Uppercasing lets lowercase letters share the uppercase patterns.
            Dim textCode As String = barcodeText.Substring(ixCode, 1).ToUpper()

            If (s_Code39Translations.Contains(textCode)) Then
                Dim translation As String = s_Code39Translations(textCode).ToString()

                ' The one-unit gap goes before every character after the first, matching the
                ' Length - 1 gaps in the width budget.
                If (ixCode > 0) Then
                    xnext = xnext + unitWidth
                End If

                ' Bars are filled in black over the white background painted earlier; spaces only
                ' advance the position.
                For innerCode As Integer = 0 To translation.Length - 1
                    Select Case translation.Substring(innerCode, 1)
                        Case "b"
                            gx.FillRectangle(barBrush, xnext, r.Y, unitWidth, lineHeight)
                            xnext = xnext + unitWidth
                        Case "B"
                            gx.FillRectangle(barBrush, xnext, r.Y, wideWidth, lineHeight)
                            xnext = xnext + wideWidth
                        Case "w"
                            xnext = xnext + unitWidth
                        Case "W"
                            xnext = xnext + wideWidth
                    End Select
                Next

            End If
        Next

        barBrush.Dispose()
        spaceBrush.Dispose()
    End Sub

    ''' <summary>
    ''' Replaces the whole table each time it is called; the renderers call it only when no table
    ''' exists yet.
    ''' </summary>
    Public Shared Sub InitializeCode39Translations()
        s_Code39Translations = New Hashtable()

        s_Code39Translations.Add("*", "bWbwBwBwb")
        s_Code39Translations.Add("0", "bwbWBwBwb")
        s_Code39Translations.Add("1", "BwbWbwbwB")
        s_Code39Translations.Add("2", "bwBWbwbwB")
        s_Code39Translations.Add("3", "BwBWbwbwb")
        s_Code39Translations.Add("4", "bwbWBwbwB")
        s_Code39Translations.Add("5", "BwbWBwbwb")
        s_Code39Translations.Add("6", "bwBWBwbwb")
        s_Code39Translations.Add("7", "bwbWbwBwB")
        s_Code39Translations.Add("8", "BwbWbwBwb")
        s_Code39Translations.Add("9", "bwBWbwBwb")

        s_Code39Translations.Add("A", "BwbwbWbwB")
        s_Code39Translations.Add("B", "bwBwbWbwB")
        s_Code39Translations.Add("C", "BwBwbWbwb")
        s_Code39Translations.Add("D", "bwbwBWbwB")
        s_Code39Translations.Add("E", "BwbwBWbwb")
        s_Code39Translations.Add("F", "bwBwBWbwb")
        s_Code39Translations.Add("G", "bwbwbWBwB")
        s_Code39Translations.Add("H", "BwbwbWBwb")
        s_Code39Translations.Add("I", "bwBwbWBwb")
        s_Code39Translations.Add("J", "bwbwBWBwb")
        s_Code39Translations.Add("K", "BwbwbwbWB")
        s_Code39Translations.Add("L", "bwBwbwbWB")
        s_Code39Translations.Add("M", "BwBwbwbWb")
        s_Code39Translations.Add("N", "bwbwBwbWB")
        s_Code39Translations.Add("O", "BwbwBwbWb")
        s_Code39Translations.Add("P", "bwBwBwbWb")
        s_Code39Translations.Add("Q", "bwbwbwBWB")
        s_Code39Translations.Add("R", "BwbwbwBWb")
        s_Code39Translations.Add("S", "bwBwbwBWb")
        s_Code39Translations.Add("T", "bwbwBwBWb")
        s_Code39Translations.Add("U", "BWbwbwbwB")
        s_Code39Translations.Add("V", "bWBwbwbwB")
        s_Code39Translations.Add("W", "BWBwbwbwb")
        s_Code39Translations.Add("X", "bWbwBwbwB")
        s_Code39Translations.Add("Y", "BWbwBwbwb")
        s_Code39Translations.Add("Z", "bWBwBwbwb")

        s_Code39Translations.Add("-", "bWbwbwBwB")
        s_Code39Translations.Add(".", "BWbwbwBwb")
        s_Code39Translations.Add(" ", "bWBwbwBwb")
        s_Code39Translations.Add("$", "bWbWbWbwb")
        s_Code39Translations.Add("/", "bWbWbwbWb")
        s_Code39Translations.Add("+", "bWbwbWbWb")
        s_Code39Translations.Add("%", "bwbWbWbWb")
    End Sub

    ''' <summary>
    ''' Uses the same text path as drawing, including GettingText handlers, so the text measured is
    ''' the text OnDrawContent would render.
    ''' </summary>
    Public Function IsTextTruncated(ByVal dataSource As Object) As Boolean
        Dim result As Boolean = False
        Dim text As String = GetTextFromData(dataSource)
        RaiseEvent GettingText(Me, text, dataSource)

        If text Is Nothing OrElse text.Length <= 0 Then Return result
        ' Unlike OnDrawContent, this subtracts BorderWidth plus one from every side whatever
        ' BorderStyle says, and it adds no parent offset. With BorderWidth 1 the box shrinks by 4
        ' pixels in each direction.
        Dim x As Integer = (m_bounds.Left + BorderWidth + 1)
        Dim w As Integer = (m_bounds.Width - (BorderWidth * 2) - 2)
        Dim y As Integer = (m_bounds.Top + BorderWidth + 1)
        Dim h As Integer = (m_bounds.Height - (BorderWidth * 2) - 2)
        If Not m_padding Is Nothing Then
            x += m_padding.Left
            y += m_padding.Top
            w -= m_padding.Horizontal
            h -= m_padding.Vertical
        End If
        result = NorlanorDraw.IsTextTruncated(text, m_font, New Rectangle(x, y, w, h), m_wordWrap)
        Return result
    End Function

    ''' <summary>
    ''' Writes the element as print XML: either barcode line elements, or an optional font element
    ''' followed by one text element. GettingText is not raised here, so handlers cannot change the
    ''' printed text.
    ''' </summary>
    Protected Overrides Sub AppendPrintContentXml(ByVal sb As System.Text.StringBuilder, ByRef currentFont As System.Drawing.Font, ByVal offsetX As Integer, ByVal offsetY As Integer, ByVal dataSource As Object)

        Dim text As String = GetTextFromData(dataSource)
        ' Borders are not subtracted here.
        Dim x As Integer = (offsetX + Bounds.Left)
        Dim y As Integer = (offsetY + Bounds.Top)
        Dim w As Integer = Bounds.Width
        Dim h As Integer = Bounds.Height
        If Not m_padding Is Nothing Then
            x += m_padding.Left
            y += m_padding.Top
            w -= m_padding.Horizontal
            h -= m_padding.Vertical
        End If
        ' Empty text writes nothing at all, not even a font change.
        If text Is Nothing OrElse text.Length <= 0 Then Return
        If IsBarcode Then
            AppendPrintContentXMLBarcode(sb, text, New Rectangle(x, y, w, h), BarcodeSymbology, ContentAlignment)
        Else

            ' Fonts are compared by reference, and currentFont is passed ByRef and updated, so a
            ' run of elements sharing one Font object emits a single F element. A different Font
            ' object with identical settings still emits its own.
            If Not Font Is currentFont Then
                sb.Append("<F ")
                sb.Append("n=""")
                sb.Append(Font.Name)
                sb.Append(""" ")
                sb.Append("s=""")
                sb.Append(Font.Size)
                sb.Append(""" ")
                sb.Append("b=""")
                If (Font.Style And FontStyle.Bold) = FontStyle.Bold Then
                    sb.Append("true")
                Else
                    sb.Append("false")
                End If
                sb.Append(""" ")
                sb.Append("i=""")
                If (Font.Style And FontStyle.Italic) = FontStyle.Italic Then
                    sb.Append("true")
                Else
                    sb.Append("false")
                End If
                sb.Append(""" ")
                sb.Append("u=""")
                If (Font.Style And FontStyle.Underline) = FontStyle.Underline Then
                    sb.Append("true")
                Else
                    sb.Append("false")
                End If
                sb.Append(""" ")
                sb.Append("/>")
                sb.Append(ControlChars.CrLf)
                currentFont = Font
            End If


            ' The ampersand is escaped first so that the entities produced by the later
            ' replacements are not escaped a second time.
            If text.IndexOf("&") >= 0 Then
                text = text.Replace("&", "&amp;")
            End If
            If text.IndexOf("<") >= 0 Then
                text = text.Replace("<", "&lt;")
            End If
            If text.IndexOf(">") >= 0 Then
                text = text.Replace(">", "&gt;")
            End If
            If text.IndexOf("'") >= 0 Then
                text = text.Replace("'", "&apos;")
            End If
            If text.IndexOf(""""c) >= 0 Then
                text = text.Replace("""", "&quot;")
            End If

            sb.Append("<DT ")
            sb.Append("x=""")
            sb.Append(x.ToString())
            sb.Append(""" ")
            sb.Append("y=""")
            sb.Append(y.ToString())
            sb.Append(""" ")
            sb.Append("w=""")
            sb.Append(w.ToString())
            sb.Append(""" ")
            sb.Append("h=""")
            sb.Append(h.ToString())
            sb.Append(""" ")
            sb.Append("ww=""")
            ' Boolean.ToString gives "True" or "False"; lowering it matches the true/false values
            ' used in the F element.
            sb.Append(m_wordWrap.ToString().ToLower())
            sb.Append(""" ")
            sb.Append("a=""")
            ' Alignment is written as its numeric enum value.
            sb.Append(CInt(ContentAlignment).ToString())
            sb.Append(""" ")
            sb.Append("t=""")
            sb.Append(text)
            sb.Append(""" ")
            sb.Append("/>")
            sb.Append(ControlChars.CrLf)

        End If
    End Sub

    Private Shared Sub AppendPrintContentXMLBarcode(ByVal sb As System.Text.StringBuilder, ByVal text As String, ByVal r As Rectangle, ByVal barcodeSymbology As String, ByVal contentAlignment As Alignment)
        If (barcodeSymbology IsNot Nothing AndAlso barcodeSymbology.ToLower = "code39") Then
            AppendPrintContentXMLCode39(sb, text, r, contentAlignment)
        Else
            AppendPrintContentXMLCode39(sb, text, r, contentAlignment)
        End If
    End Sub

    ''' <summary>
    ''' Mirrors RenderCode39 but emits XML lines instead of filling rectangles. Its width budget has
    ''' no 20-unit margin, so bars start at r.X plus the alignment share of the leftover pixels, and
    ''' no white background is written.
    ''' </summary>
    Private Shared Sub AppendPrintContentXMLCode39(ByVal sb As System.Text.StringBuilder, ByVal text As String, ByVal r As Rectangle, ByVal contentAlignment As Alignment)
        If s_Code39Translations Is Nothing Then
            InitializeCode39Translations()
        End If

        Dim barcodeText As String = "*" + text.Replace("*", "") + "*"

        Dim lineHeight As Integer = r.Height
        ' Example: "*AB*" gives 4*15 + 3 = 63 units. In 200 pixels unitWidth is 3, wide elements
        ' are 9 and the leftover is 200 - 189 = 11, so centered bars start at r.X + 5.
        Dim barcodeWidth As Integer = barcodeText.Length * 15 + barcodeText.Length - 1
        Dim unitWidth As Integer = CInt(Math.Floor(r.Width / barcodeWidth))
        Dim wideWidth As Integer = unitWidth * 3

        Dim leftBarPadding As Integer = r.Width - (barcodeWidth * unitWidth)

        Dim xnext As Integer
        Select Case (contentAlignment)
            Case Alignment.BottomCenter, Alignment.MidCenter, Alignment.TopCenter
                xnext = r.X + (leftBarPadding \ 2)
            Case Alignment.BottomRight, Alignment.MidRight, Alignment.TopRight
                xnext = r.X + (leftBarPadding)
            Case Else
                xnext = r.X
        End Select

        For ixCode As Integer = 0 To barcodeText.Length - 1
            Dim textCode As String = barcodeText.Substring(ixCode, 1).ToUpper()

            If s_Code39Translations.Contains(textCode) Then
                Dim translation As String = s_Code39Translations(textCode).ToString()

                If ixCode > 0 Then
                    xnext = xnext + unitWidth
                End If

                For innerCode As Integer = 0 To translation.Length - 1

                    Select Case translation.Substring(innerCode, 1)
                        Case "b"
                            DrawBarcodeLines(sb, xnext, r.Y, unitWidth, lineHeight)
                            xnext = xnext + unitWidth
                        Case "B"
                            DrawBarcodeLines(sb, xnext, r.Y, wideWidth, lineHeight)
                            xnext = xnext + wideWidth
                        Case "w"
                            xnext = xnext + unitWidth
                        Case "W"
                            xnext = xnext + wideWidth
                    End Select
                Next

            End If
        Next
    End Sub

    ''' <summary>
    ''' A bar of width w becomes w adjacent vertical lines one pixel apart, from column x to x + w -
    ''' 1. For w = 3 at x = 10 the lines sit at 10, 11 and 12, each running from y to y + h.
    ''' </summary>
    Private Shared Sub DrawBarcodeLines(ByVal sb As StringBuilder, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer)
        Dim x2 As Integer = (x + w - 1)
        For lineX As Integer = x To x2
            AppendDrawLineXml(sb, lineX, y, lineX, y + h)
        Next
    End Sub

    ''' <summary>
    ''' An empty key leaves the current font or color untouched; a non-empty key replaces it with
    ''' the current theme's value.
    ''' </summary>
    Public Overrides Sub ApplyTheme()
        MyBase.ApplyTheme()

        If Not String.IsNullOrEmpty(m_fontSK) Then _
            m_font = ThemeManager.CurrentTheme.GetFont(m_fontSK)
        If Not String.IsNullOrEmpty(m_foreColorSK) Then _
            m_foreColor = ThemeManager.CurrentTheme.GetColor(m_foreColorSK)

    End Sub

    ''' <summary>
    ''' WordWrap and IsBarcode are always copied, while the string keys and symbology are copied
    ''' only when non-empty, so blank config values keep what is already set. Keys stored here
    ''' change the font and color only once ApplyTheme runs.
    ''' </summary>
    Friend Sub ApplyConfig(ByVal config As Config.cTextElementBase)
        MyBase.ApplyConfig(config)

        WordWrap = config.WordWrap
        IsBarcode = config.IsBarcode

        If Not String.IsNullOrEmpty(config.FontSK) Then _
            FontSK = config.FontSK
        If Not String.IsNullOrEmpty(config.ForeColorSK) Then _
            ForeColorSK = config.ForeColorSK

        If Not String.IsNullOrEmpty(config.BarcodeSymbology) Then _
            BarcodeSymbology = config.BarcodeSymbology

    End Sub
End Class

' Shared GDI+ helpers for scaling coordinates by the screen factor and for drawing images with
' alignment and clipping. They also draw aligned text with line splitting, word wrap and "..."
' truncation, shadowed text, rounded and 3D rectangles, gradients, alpha-blended images and screen
' captures. Text goes from DrawStringAligned, optionally through GetWrappedStringArray, then
' through line splitting and GetTruncatedString into DrawAlignedStringArray; every placement uses
' GetPointFromAlignment. The class keeps two pieces of shared state: the scale factor, read on
' first use, and one ImageAttributes reused by the colour-keyed image overload. The image helpers
' narrow the Graphics clip to the target rectangle and restore the previous clip afterwards.
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Collections.Generic
Public Class NorlanorDraw
    ''' <summary>
    ''' Double.MinValue marks "not read yet". The factor is fetched once from the environment
    ''' manager and then reused, so a later change of that value is not picked up.
    ''' </summary>
    Private Shared _screenScaleFactor As Double = Double.MinValue

    Public Shared Function ScaleCoordinate(ByVal coord As Integer) As Integer
        If _screenScaleFactor = Double.MinValue Then
            _screenScaleFactor = Norlanor.NorlanorCore.Instance.EnvironmentManager.ScreenScaleFactor
        End If
        ' CInt rounds to the nearest integer and sends halves to even. With a factor of 1.5, 3
        ' becomes 4.5 and then 4, while 5 becomes 7.5 and then 8.
        Return CInt(coord * _screenScaleFactor)
    End Function

    ''' <summary>
    ''' Each of the four values is scaled on its own, so after rounding the right or bottom edge can
    ''' differ by a pixel from scaling that edge directly.
    ''' </summary>
    Public Shared Function ScaleRectangle(ByVal x As Integer, ByVal y As Integer, _
                                          ByVal w As Integer, ByVal h As Integer) As Rectangle
        Return New Rectangle(ScaleCoordinate(x), ScaleCoordinate(y), _
                             ScaleCoordinate(w), ScaleCoordinate(h))
    End Function

    Public Shared Function ScaleRectangle(ByVal rect As Rectangle) As Rectangle
        Return ScaleRectangle(rect.X, rect.Y, rect.Width, rect.Height)
    End Function

    ''' <summary>
    ''' Draws the image at its natural size at the point GetPointFromAlignment gives; any part
    ''' outside containerRectangle is clipped off.
    ''' </summary>
    Public Shared Sub DrawImageAligned(ByVal img As Image, _
                                       ByVal align As Alignment, _
                                       ByVal containerRectangle As Rectangle, _
                                       ByVal gx As Graphics)

        Dim rOldClipRegion As Region = gx.Clip
        ' The clone is intersected with the container so the caller's existing clip still limits
        ' the drawing; the saved region is assigned back at the end.
        Dim rNewClipRegion As Region = rOldClipRegion.Clone
        rNewClipRegion.Intersect(containerRectangle)
        gx.Clip = rNewClipRegion

        Dim pt As Point = GetPointFromAlignment(align, img.Size, containerRectangle)
        gx.DrawImage(img, pt.X, pt.Y)

        gx.ResetClip()
        gx.Clip = rOldClipRegion
    End Sub

    ''' <summary>
    ''' Shared by every call of the colour-keyed overload. Its colour key is overwritten on each
    ''' call, so no colour carries over from one draw to the next.
    ''' </summary>
    Private Shared _transImgAtt As Imaging.ImageAttributes

    Public Shared Sub DrawImageAligned(ByVal img As Image, _
                                     ByVal align As Alignment, _
                                     ByVal containerRectangle As Rectangle, _
                                     ByVal g As Graphics, _
                                     ByVal transparentColor As Color)

        'Always reset the clip when done....
        Dim rOldClipRegion As Region = g.Clip
        Dim rClipRegion As Region = rOldClipRegion.Clone
        rClipRegion.Intersect(containerRectangle)
        g.Clip = rClipRegion

        If _transImgAtt Is Nothing Then _transImgAtt = New Imaging.ImageAttributes
        ' Low and high keys are the same colour, so only pixels exactly equal to transparentColor
        ' are left undrawn.
        _transImgAtt.SetColorKey(transparentColor, transparentColor)

        Dim pt As Point = GetPointFromAlignment(align, img.Size, containerRectangle)

        ' Destination and source sizes match, so the image is not scaled; only the colour key is
        ' applied.
        g.DrawImage(img, _
                    New Rectangle(pt.X, pt.Y, img.Width, img.Height), _
                    0, 0, img.Width, img.Height, _
                    GraphicsUnit.Pixel, _
                    _transImgAtt)
        g.ResetClip()
        g.Clip = rOldClipRegion
    End Sub
    ''' <summary>
    ''' Shrinks the image to fit the container while keeping its aspect ratio. Images that already
    ''' fit are drawn at natural size and are never enlarged.
    ''' </summary>
    Public Shared Sub DrawImageScaledAligned(ByVal img As Image, _
                                       ByVal align As Alignment, _
                                       ByVal containerRectangle As Rectangle, _
                                       ByVal g As Graphics)

        'Always reset the clip when done....
        Dim rOldClipRegion As Region = g.Clip
        Dim rClipRegion As Region = rOldClipRegion.Clone
        rClipRegion.Intersect(containerRectangle)
        g.Clip = rClipRegion

        Dim wImage As Integer = img.Width
        Dim hImage As Integer = img.Height
        Dim ar As Double = img.Width / img.Height
        ' Width is fitted first, then height, so both limits hold at the end. Example: 200x100
        ' into 100x80 gives 100x50, while 100x200 into 100x80 keeps width 100, then drops to
        ' height 80 and width 40.
        If wImage > containerRectangle.Width Then
            'Scale to width
            wImage = containerRectangle.Width
            hImage = CInt(wImage / ar)
        End If
        If hImage > containerRectangle.Height Then
            'Scale to height
            hImage = containerRectangle.Height
            wImage = CInt(hImage * ar)
        End If

        Dim pt As Point = GetPointFromAlignment(align, _
                                                New Size(wImage, hImage), _
                                                containerRectangle)

        g.DrawImage(img, _
                    New Rectangle(pt.X, pt.Y, wImage, hImage), _
                    New Rectangle(0, 0, img.Width, img.Height), _
                    GraphicsUnit.Pixel)
        g.ResetClip()
        g.Clip = rOldClipRegion
    End Sub
    'Assumption:  The bounding rectangle is known to be wide enough to hold the string
    Public Shared Sub DrawStringAligned(ByVal s As String, _
                                        ByVal f As Font, ByVal b As Brush, _
                                        ByVal align As Alignment, _
                                        ByVal containerRectangle As Rectangle, _
                                        ByVal g As Graphics)

        ' Nothing or empty text draws nothing.
        If s Is Nothing OrElse s.Length <= 0 Then
            Exit Sub
        End If
        Dim drawStrings As New List(Of String)()
        Dim text As String = s
        ' Every form of line break (CR LF, lone CR, lone LF) ends up as CR LF, so one Split
        ' handles all three. CR LF is collapsed first so that it does not turn into two breaks.
        If text.Contains(vbCrLf) Then
            text = text.Replace(vbCrLf, vbLf) 'Just for saftey since we will need to convert to a \r\n  in a moment...
        End If
        If text.Contains(vbCr) Then
            text = text.Replace(ControlChars.Cr, ControlChars.Lf)
        End If
        If text.Contains(vbLf) Then
            text = text.Replace(vbLf, vbCrLf)
        End If
        Dim sLines As String() = Split(text, vbCrLf)
        ' Each line is cut to the container width on its own, with a trailing "...", so long lines
        ' are shortened rather than wrapped.
        For si As Integer = 0 To sLines.GetUpperBound(0)
            drawStrings.Add(NorlanorDraw.GetTruncatedString(sLines(si), f, containerRectangle, g))
        Next
        ' Trailing empty lines are dropped, keeping at least one, so text ending in a break does
        ' not take up space in vertical alignment. The word-wrap overload always produces such a
        ' break. Example: "a" CR LF CR LF splits into "a", "", "" and leaves only "a".
        Do Until drawStrings.Count < 2
            If sLines(drawStrings.Count - 1).Length = 0 Then
                drawStrings.RemoveAt(drawStrings.Count - 1)
            Else
                Exit Do
            End If

        Loop
        DrawAlignedStringArray(drawStrings, f, b, align, containerRectangle, g)

    End Sub

    ''' <summary>
    ''' With wordWrap, GetWrappedStringArray breaks the text into lines, which are joined with CR LF
    ''' and passed to the other overload; that overload splits them again and fits each line to the
    ''' width. Without wordWrap the other overload is called directly, so only explicit line breaks
    ''' start new lines.
    ''' </summary>
    Public Shared Sub DrawStringAligned(ByVal s As String, _
                                        ByVal f As Font, ByVal b As Brush, _
                                        ByVal align As Alignment, _
                                        ByVal containerRectangle As Rectangle, _
                                        ByVal g As Graphics, _
                                        ByVal wordWrap As Boolean)

        If s Is Nothing OrElse s.Length <= 0 Then
            Return
        End If
        If wordWrap Then
            Dim sb As New StringBuilder
            Dim lineHeight As Integer = CInt(g.MeasureString("W", f).Height)
            Dim drawStrings As List(Of String) = GetWrappedStringArray(s, f, containerRectangle, g)
            For i As Integer = 0 To drawStrings.Count - 1
                sb.Append(drawStrings(i))
                sb.Append(vbCrLf)
            Next
            Dim wrappedText As String = sb.ToString()
            drawStrings.Clear()
            DrawStringAligned(wrappedText, f, b, align, containerRectangle, g)
        Else
            DrawStringAligned(s, f, b, align, containerRectangle, g)
        End If

    End Sub


    ''' <summary>
    ''' Several lines are drawn as one block, whose height is the first line's height times the
    ''' number of lines shown. The block is aligned vertically as a whole, and each line is aligned
    ''' horizontally by its own measured width.
    ''' </summary>
    Private Shared Sub DrawAlignedStringArray(ByVal drawStrings As List(Of String), _
                                                ByVal f As Font, ByVal b As Brush, _
                                                ByVal align As Alignment, _
                                                ByVal containerRectangle As Rectangle, _
                                                ByVal g As Graphics)
        Dim lineHeight As Integer = CInt(g.MeasureString("W", f).Height)
        ' The number of lines that fit is the container height divided by the height of "W"; a
        ' height of 50 with 16-pixel lines gives 3.
        Dim maxLines As Integer = containerRectangle.Height \ lineHeight
        ' Clamping applies only to several lines. A single line goes to the other branch and is
        ' drawn even if it is taller than the container.
        If drawStrings.Count > 1 Then
            If maxLines > drawStrings.Count Then
                maxLines = drawStrings.Count
            ElseIf maxLines <= 0 Then
                maxLines = 1
            End If


            ' When lines are cut off, the last visible line gets "..." unless it already ends with
            ' it. The dots are appended if the line still fits the width; otherwise the padded
            ' line goes through GetTruncatedString, which trims its end and adds "..." until it
            ' fits one line of the container width. Example: 5 lines in a 50-high box with
            ' 16-pixel lines show 3, and the third ends in "...".
            If Not drawStrings.Count <= maxLines AndAlso Not drawStrings(maxLines - 1).EndsWith("...") Then
                If g.MeasureString(drawStrings(maxLines - 1) + "...", f).Width <= containerRectangle.Width Then
                    drawStrings(maxLines - 1) += "..."
                Else
                    'Contains too many characters to show last line with "..." do a truncate check here
                    drawStrings(maxLines - 1) = GetTruncatedString(drawStrings(maxLines - 1) + " XXX", f, _
                                                                   New Rectangle(0, 0, containerRectangle.Width, lineHeight), _
                                                                   g)

                End If
            End If
            Dim fontHeight As Integer = CInt(g.MeasureString(drawStrings(0), f).Height)
            Dim stringRect As New Size(1, fontHeight * maxLines)
            Dim y As Integer = GetPointFromAlignment(align, stringRect, containerRectangle).Y
            For iLine As Integer = 0 To maxLines - 1
                Dim lineRect As Size = g.MeasureString(drawStrings(iLine), f).ToSize()
                ' Only X is taken from this point; Y comes from the running block position, which
                ' advances by the first line's height.
                Dim iTextStart As Point = GetPointFromAlignment(align, lineRect, containerRectangle)

                g.DrawString(drawStrings(iLine), f, b, CSng(iTextStart.X), CSng(y))
                y += fontHeight
            Next
        Else
            'Only one line
            Dim lineRect As Size = g.MeasureString(drawStrings(0), f).ToSize()
            Dim iTextStart As Point = GetPointFromAlignment(align, lineRect, containerRectangle)

            g.DrawString(drawStrings(0), f, b, CSng(iTextStart.X), CSng(iTextStart.Y))

        End If
    End Sub

    ''' <summary>
    ''' Breaks text into at most as many lines as fit the rectangle's height, and at least one. If
    ''' the whole text already fits the width, it returns a one-item list. Lines built from words
    ''' keep a trailing space after each word.
    ''' </summary>
    Public Shared Function GetWrappedStringArray(ByVal s As String, _
                                                ByVal f As Font, _
                                                ByVal r As Rectangle, _
                                                ByVal g As Graphics) As List(Of String)
        Dim textSize As SizeF = g.MeasureString(s, f)
        If CInt(textSize.Width) <= r.Width Then
            Dim rv As New List(Of String)
            rv.Add(s)
            Return rv
        End If

        textSize = g.MeasureString("W", f)
        Dim lineHeight As Integer = CInt(textSize.Height)
        Dim maxLines As Integer = r.Height \ lineHeight
        If maxLines < 1 Then
            maxLines = 1
        End If

        Dim stringsArePerChar As Boolean = False
        Dim words As String()
        Dim wSpace As Integer
        ' Spaces split the text into words. Text with no space, or whose only space is its first
        ' character, is wrapped character by character instead.
        If s.IndexOf(" ") > 0 Then
            words = Split(s, " ")
            textSize = g.MeasureString(" ", f)
            wSpace = CInt(textSize.Width)
        Else
            stringsArePerChar = True
            wSpace = 0
            Dim wordChars As Char() = s.ToCharArray()
            ReDim words(wordChars.GetUpperBound(0))
            Dim iLetter As Integer
            For iLetter = wordChars.GetLowerBound(0) To wordChars.GetUpperBound(0)
                words(iLetter) = wordChars(iLetter).ToString()
            Next

        End If
        Dim rv1 As New List(Of String)(maxLines)
        Dim sb As New StringBuilder
        Dim iw As Integer = 0
        Dim sTest As String
        ' Each pass does one of three things: adds the next word to the current line, closes the
        ' line, or stores a word that cannot fit an empty line after cutting it to the width. The
        ' loop stops when the words run out or maxLines lines are stored.
        Do While iw <= words.GetUpperBound(0) AndAlso rv1.Count < maxLines
            If stringsArePerChar Then
                sTest = sb.ToString() & words(iw)
            Else
                sTest = sb.ToString() & words(iw) & " "
            End If

            textSize = g.MeasureString(sTest, f)
            ' The test is strict, so a line exactly as wide as the rectangle is not accepted.
            If CInt(textSize.Width) < r.Width Then
                sb.Append(words(iw))
                If stringsArePerChar = False Then
                    sb.Append(" ")
                End If
                iw += 1
            Else
                ' The word that did not fit is not consumed here; it is tried again on the fresh
                ' line.
                If Not String.IsNullOrEmpty(sb.ToString()) Then
                    rv1.Add(sb.ToString())
                    sb = New StringBuilder()
                Else
                    'Need to find truncated text that fits
                    rv1.Add(GetTruncatedString(words(iw), f, New Rectangle(0, 0, r.Width, lineHeight), g))
                    iw += 1
                End If

            End If
        Loop
        ' If the line limit was reached with words left over, the next word is appended to the
        ' last line and the result passed through GetTruncatedString. That gives the line a
        ' trailing "..." whenever the combined text is wider than the rectangle.
        If rv1.Count = maxLines AndAlso iw <= words.GetUpperBound(0) Then
            If Not rv1(maxLines - 1).ToString().EndsWith("...") Then
                ' Put as much of the text as we can on the last line                    
                rv1(maxLines - 1) = GetTruncatedString(rv1(maxLines - 1).ToString() & words(iw), f, New Rectangle(0, 0, r.Width, lineHeight), g)

            End If
        ElseIf sb.Length > 0 Then
            ' Otherwise the unfinished line, if any, becomes the final line.
            rv1.Add(sb.ToString())
        End If
        Return rv1

    End Function

    ''' <summary>
    ''' Draws shadowDepth copies in bottomColor, offset diagonally from shadowDepth pixels down to
    ''' 1, then the text in topColor at (x, y) on top. A depth of 0 or less draws only the top text.
    ''' </summary>
    Public Shared Sub DrawStringShadowed(ByVal s As String, ByVal f As Font, _
                                            ByVal topColor As Color, ByVal bottomColor As Color, _
                                            ByVal x As Integer, ByVal y As Integer, _
                                            ByVal shadowDepth As Integer, _
                                            ByVal g As Graphics)

        Dim bShadow As New SolidBrush(bottomColor)
        Dim i As Integer
        For i = shadowDepth To 1 Step -1
            g.DrawString(s, f, bShadow, CSng(x + i), CSng(y + i))
        Next
        bShadow.Color = topColor
        g.DrawString(s, f, bShadow, CSng(x), CSng(y))

    End Sub
    Public Shared Sub DrawStringShadowedGradient(ByVal s As String, ByVal f As Font, _
                              ByVal topColor As Color, ByVal bottomColor As Color, _
                              ByVal x As Integer, ByVal y As Integer, _
                              ByVal shadowDepth As Integer, _
                              ByVal g As Graphics)

        Dim bShadow As New SolidBrush(bottomColor)
        g.DrawString(s, f, bShadow, CSng(x + shadowDepth), CSng(y + shadowDepth))
        If shadowDepth > 1 Then
            ' Each channel's step is the integer difference divided by depth - 1. Example: red
            ' going from 0 to 90 with depth 4 gives a step of 30, so the copy at offset 3 has red
            ' 90 and the one at offset 2 has red 60. The loop stops at offset 2.
            Dim stepR As Integer = (CInt(bottomColor.R) - CInt(topColor.R)) \ (shadowDepth - 1)
            Dim stepG As Integer = (CInt(bottomColor.G) - CInt(topColor.G)) \ (shadowDepth - 1)
            Dim stepB As Integer = (CInt(bottomColor.B) - CInt(topColor.B)) \ (shadowDepth - 1)
            Dim i As Integer
            For i = shadowDepth - 1 To 2 Step -1
                bShadow.Color = Color.FromArgb(topColor.R + stepR * i, topColor.G + stepG * i, _
                                               topColor.B + stepB * i)

                g.DrawString(s, f, bShadow, CSng(x + i), CSng(y + i))
            Next
        End If
        bShadow.Color = topColor
        g.DrawString(s, f, bShadow, CSng(x), CSng(y))

    End Sub


    ''' <summary>
    ''' Only the rectangle's width is used. If s fits, it is returned unchanged. Otherwise each pass
    ''' removes one more character from the end of s, counting from an estimated start, and appends
    ''' "...". It stops once the measured width fits or the count reaches the length of s.
    ''' </summary>
    Public Shared Function GetTruncatedString(ByVal s As String, ByVal f As Font, _
                                              ByVal containerRectangle As Rectangle, _
                                              ByVal g As Graphics) As String
        Dim sMeasure As String = s
        Dim w As Integer = CInt(g.MeasureString(sMeasure, f).Width)
        If w > containerRectangle.Width Then
            ' We need to truncate the text
            Dim i As Integer = (w - (containerRectangle.Width * s.Length)) \ w 'Start guessing at
            While (w > containerRectangle.Width) And (i < s.Length)
                i += 1
                sMeasure = Mid(s, 1, s.Length - i) & "..."
                w = CInt(g.MeasureString(sMeasure, f).Width)
            End While
        End If

        Return sMeasure
    End Function

    ''' <summary>
    ''' Bits of align pick the position: 8 means bottom, else 4 means vertical centre, else top; 2
    ''' means right, else 1 means horizontal centre, else left. Example: content 30x10 in (10, 20,
    ''' 100, 40) with bits 4 and 1 gives (45, 35). Content larger than the container gets a point
    ''' before its left or top edge.
    ''' </summary>
    Public Shared Function GetPointFromAlignment(ByVal align As Alignment, _
                                                 ByVal contentSize As Size, _
                                                 ByVal containerRectangle As Rectangle) As Point

        Dim pt As New Point(0, 0)

        If ((CInt(align) And 8) > 0) Then
            pt.Y = containerRectangle.Bottom - contentSize.Height
        ElseIf ((CInt(align) And 4) > 0) Then
            pt.Y = ((containerRectangle.Height - contentSize.Height) \ 2) + containerRectangle.Top
        Else
            pt.Y = containerRectangle.Top
        End If

        If ((CInt(align) And 2) > 0) Then
            pt.X = containerRectangle.Right - contentSize.Width
        ElseIf ((CInt(align) And 1) > 0) Then
            pt.X = ((containerRectangle.Width - contentSize.Width) \ 2) + containerRectangle.Left
        Else
            pt.X = containerRectangle.Left

        End If
        Return pt
    End Function

    Public Shared Sub FillRoundedRectangle(ByVal g As Graphics, ByVal b As SolidBrush, _
                                            ByVal r As Rectangle, ByVal cornerRadius As Integer)
        FillRoundedRectangle(g, b, r.Left, r.Top, r.Width, r.Height, cornerRadius)
    End Sub
    ''' <summary>
    ''' Fills four corner circles of diameter 2 * cornerRadius and two overlapping bands. One band
    ''' is full width but short of top and bottom by the radius, the other full height but short of
    ''' the sides, and together they cover the shape. The right and bottom circles sit one pixel in
    ''' from the edge.
    ''' </summary>
    Public Shared Sub FillRoundedRectangle(ByVal g As Graphics, ByVal b As SolidBrush, _
                                            ByVal x As Integer, ByVal y As Integer, _
                                            ByVal width As Integer, ByVal height As Integer, _
                                            ByVal cornerRadius As Integer)

        g.FillEllipse(b, x, y, cornerRadius * 2, cornerRadius * 2)
        g.FillEllipse(b, x + width - 1 - (cornerRadius * 2), y, cornerRadius * 2, cornerRadius * 2)
        g.FillEllipse(b, x, y + height - 1 - (cornerRadius * 2), cornerRadius * 2, cornerRadius * 2)
        g.FillEllipse(b, x + width - 1 - (cornerRadius * 2), y + height - 1 - (cornerRadius * 2), cornerRadius * 2, cornerRadius * 2)
        g.FillRectangle(b, x, y + cornerRadius, width, height - (cornerRadius * 2))
        g.FillRectangle(b, x + cornerRadius, y, width - (cornerRadius * 2), height)

    End Sub
    Public Shared Sub FillRoundedRectangle3D(ByVal g As Graphics, _
                                             ByVal rect As Rectangle, _
                                            ByVal cornerRadius As Integer, _
                                            ByVal shadowDepth As Integer, _
                                            ByVal borderBrush As SolidBrush, _
                                            ByVal bodyBrush As SolidBrush, _
                                            ByVal highlightBrush As SolidBrush, _
                                            ByVal shadowBrush As SolidBrush)

        FillRoundedRectangle3D(g, rect.X, rect.Y, _
                               rect.Width, rect.Height, _
                               cornerRadius, shadowDepth, _
                                borderBrush, bodyBrush, highlightBrush, shadowBrush)

    End Sub

    ''' <summary>
    ''' Paints five rounded layers back to front, so each covers the ones before it: shadow offset
    ''' by shadowDepth, then border, then body inset by the border width. Next comes a highlight
    ''' inset again and one scaled pixel smaller at right and bottom, and finally body again,
    ''' shifted one highlight width down and right. The last layer covers the highlight except a
    ''' thin strip along its top and left. At scale 1 that last layer reaches the right and bottom
    ''' edges of the first body layer.
    ''' </summary>
    Public Shared Sub FillRoundedRectangle3D(ByVal g As Graphics, _
                                            ByVal x As Integer, ByVal y As Integer, _
                                            ByVal w As Integer, ByVal h As Integer, _
                                            ByVal cornerRadius As Integer, _
                                            ByVal shadowDepth As Integer, _
                                            ByVal borderBrush As SolidBrush, _
                                            ByVal bodyBrush As SolidBrush, _
                                            ByVal highlightBrush As SolidBrush, _
                                            ByVal shadowBrush As SolidBrush)

        Dim borderWidth As Integer = ScaleCoordinate(1)
        Dim bodyWidth As Integer = ScaleCoordinate(1)
        Dim highlightWidth As Integer = ScaleCoordinate(1)
        Dim r1 As Rectangle = New Rectangle(x + shadowDepth, y + shadowDepth, w - shadowDepth, h - shadowDepth)
        Dim r2 As Rectangle = New Rectangle(x, y, w - shadowDepth - ScaleCoordinate(1), h - shadowDepth)
        Dim r3 As Rectangle = New Rectangle(r2.X + borderWidth, r2.Y + borderWidth, r2.Width - (borderWidth * 2), r2.Height - (borderWidth * 2))
        Dim r4 As Rectangle = New Rectangle(r3.X + bodyWidth, r3.Y + bodyWidth, r3.Width - (bodyWidth * 2) - ScaleCoordinate(1), r3.Height - (bodyWidth * 2) - ScaleCoordinate(1))
        Dim r5 As Rectangle = New Rectangle(r4.X + highlightWidth, r4.Y + highlightWidth, r4.Width + ScaleCoordinate(1), r4.Height + ScaleCoordinate(1))

        NorlanorDraw.FillRoundedRectangle(g, shadowBrush, r1, cornerRadius)
        NorlanorDraw.FillRoundedRectangle(g, borderBrush, r2, cornerRadius)
        NorlanorDraw.FillRoundedRectangle(g, bodyBrush, r3, cornerRadius)
        NorlanorDraw.FillRoundedRectangle(g, highlightBrush, r4, cornerRadius)
        NorlanorDraw.FillRoundedRectangle(g, bodyBrush, r5, cornerRadius)

    End Sub

    ''' <summary>
    ''' Gives the height of s wrapped to width w: line count times the height of "W", so 3 lines at
    ''' 16 pixels give 48. The 10000-pixel rectangle lets many lines through before the line limit
    ''' applies. When g is Nothing, a temporary 1x1 bitmap supplies a Graphics, and both are
    ''' disposed before returning.
    ''' </summary>
    Public Shared Function GetWrappedTextHeight(ByVal s As String, ByVal f As Font, _
                                            ByVal w As Integer, ByVal g As Graphics) As Integer
        Dim bmpDummy As Bitmap = Nothing
        Dim disposeGraphics As Boolean = False
        If g Is Nothing Then
            bmpDummy = New Bitmap(1, 1)
            g = Graphics.FromImage(bmpDummy)
            disposeGraphics = True
        End If
        Dim lineHeight As Integer = CInt(g.MeasureString("W", f).Height)
        Dim r As New Rectangle(0, 0, w, 10000)
        Dim rv As List(Of String) = GetWrappedStringArray(s, f, r, g)
        If disposeGraphics Then
            g.Dispose()
            bmpDummy.Dispose()
        End If
        Return rv.Count * lineHeight
    End Function
    ''' <summary>
    ''' Text counts as truncated only when it is wider than r. Without word wrap that alone decides;
    ''' with it, the text counts only when a wrapped line, trimmed, ends in "...". Measuring uses a
    ''' Graphics on a throwaway 1x1 bitmap.
    ''' </summary>
    Public Shared Function IsTextTruncated(ByVal text As String, ByVal f As Font, _
                                           ByVal r As Rectangle, ByVal wordWrap As Boolean) As Boolean
        Dim rv As Boolean = False
        Dim bmp As New Bitmap(1, 1)
        Dim g As Graphics = Graphics.FromImage(bmp)
        Dim drawStrings As List(Of String)

        If g.MeasureString(text, f).Width > r.Width Then
            If wordWrap Then
                drawStrings = GetWrappedStringArray(text, f, r, g)
                If Not (drawStrings Is Nothing OrElse drawStrings.Count <= 0) Then
                    For i As Integer = drawStrings.Count - 1 To 0 Step -1
                        If drawStrings(i).Trim().EndsWith("...") Then
                            rv = True
                            Exit For
                        End If
                    Next
                    drawStrings.Clear()
                End If
            Else
                rv = True
            End If
        End If
        g.Dispose()
        bmp.Dispose()
        Return rv
    End Function

    ''' <summary>
    ''' Opacity is clamped: 100 or more gives 255, 0 or less gives 0, and anything between gives
    ''' percent * 255 / 100 rounded by CByte. For example, 50 gives 127.5, which rounds to 128.
    ''' </summary>
    Public Shared Sub DrawImageAlpha(ByVal gx As Graphics, ByVal bmp As Bitmap, ByVal x As Integer, ByVal y As Integer, ByVal opacityPercent As Integer)

        Dim alpha As Byte = If(opacityPercent < 100, If(opacityPercent > 0, CByte(opacityPercent * 255 / 100), CByte(0)), CByte(255))
        ' The constant alpha applies to the whole bitmap, drawn source-over.
        Dim blend As New Imaging.ColorMatrix()
        ' Matrix33 multiplies each pixel's own alpha, so pixels that are already partly
        ' transparent become more so.
        blend.Matrix33 = alpha / 255.0F
        Using attributes As New Imaging.ImageAttributes()
            attributes.SetColorMatrix(blend)
            gx.DrawImage(bmp, New Rectangle(x, y, bmp.Width, bmp.Height), 0, 0, bmp.Width, bmp.Height, GraphicsUnit.Pixel, attributes)
        End Using
    End Sub

    ''' <summary>
    ''' Draws the gradient as anti-diagonal lines between two moving points, both starting at the
    ''' top-left. The first walks down the left edge and then along the bottom; the second walks
    ''' right along the top and then down the right edge. The colour changes only in the outer loop,
    ''' and the inner loop draws two lines in one colour.
    ''' </summary>
    Public Shared Sub FillRectangleGradient(ByVal r As Rectangle, _
                                            ByVal topLeftColor As Color, _
                                            ByVal bottomRightColor As Color, _
                                            ByVal g As Graphics)

        Dim p As New Pen(Color.Black)
        Dim b As New SolidBrush(topLeftColor)
        ' The colour changes once per step over (width + height - 1) \ 2 steps, at least one, and
        ' each step draws two diagonals. A 100x50 fill with red going from 0 to 148 takes 74 steps
        ' of 2.
        Dim rShadeStop As Integer = (CInt(bottomRightColor.R) - CInt(topLeftColor.R)) \ Math.Max(1, (r.Width + r.Height - 1) \ 2)
        Dim gShadeStop As Integer = (CInt(bottomRightColor.G) - CInt(topLeftColor.G)) \ Math.Max(1, (r.Width + r.Height - 1) \ 2)
        Dim bShadeStop As Integer = (CInt(bottomRightColor.B) - CInt(topLeftColor.B)) \ Math.Max(1, (r.Width + r.Height - 1) \ 2)

        Dim xLine As Integer = r.X, yLine As Integer = r.Y
        Dim xLine2 As Integer = r.X, yLine2 As Integer = r.Y

        'Fill the start and last pixel with the stop color before we go into our loop for gradiant
        'this is to make sure that all pixels are filled.
        g.FillRectangle(b, r.X, r.Y, 2, 2) 'the things we do to make sure we hit all pixels is stunning....
        b.Color = bottomRightColor
        ' A 5x5 square of the final colour is painted over the bottom-right corner before the
        ' diagonal lines start.
        g.FillRectangle(b, r.X + r.Width - 3, r.Y + r.Height - 3, 5, 5)

        For i As Integer = 0 To ((r.Width + r.Height - 1) \ 2)

            For j As Integer = 0 To 1

                p.Color = Color.FromArgb(CInt(topLeftColor.R + (rShadeStop * i)), _
                                         CInt(topLeftColor.G + (gShadeStop * i)), _
                                         CInt(topLeftColor.B + (bShadeStop * i)))
                g.DrawLine(p, xLine, yLine, xLine2, yLine2)
                If (yLine <= (r.Y + r.Height)) Then
                    yLine += 1
                Else
                    xLine += 1
                End If
                If (xLine2 <= (r.X + r.Width)) Then
                    xLine2 += 1
                Else
                    yLine2 += 1
                End If
            Next
        Next
        p.Dispose()
    End Sub
    Public Shared Function CaptureScreen(ByVal bounds As Rectangle) As Bitmap


        ' Bounds are in screen coordinates and are copied to the bitmap's origin.
        Dim bmpScreen As New Bitmap(bounds.Width, bounds.Height)
        ' The Graphics is released right after copying; the returned bitmap, the same size as
        ' bounds, belongs to the caller.
        Dim g As Graphics = Graphics.FromImage(bmpScreen)
        g.CopyFromScreen(bounds.Location, Point.Empty, bounds.Size)
        g.Dispose()
        Return bmpScreen
    End Function
End Class

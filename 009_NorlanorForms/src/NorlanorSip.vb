' Implements a borderless on-screen input panel that switches between an alphabetic keyboard with
' caps, accented and symbol layers, a numeric keypad, a date/time spinner and a signature pad.
' Each size change rebuilds the key rectangles from the panel's width and height and pre-renders
' one static bitmap per layout. Every paint copies the active layout into a back buffer, overlays
' the labels, values and key highlight that depend on the current state, and copies the result to
' the screen. A mouse press selects a key, and a release over the same key runs OnKeyClicked.
' OnKeyClicked sends keystrokes through DeviceManager, steps SelectedDate and pushes it into a
' linked text box, or encodes captured signature points and writes them to a bound property.
' SipType picks the layout, and the date and signature fields are shared by the painting, mouse
' and property code.
Imports Norlanor.Util
Imports Norlanor

''' <summary>
''' Nothing is laid out until the first OnResize, and OnPaint draws nothing before then. The public
''' Enabled property stands for visibility, so callers show and hide the panel through it rather
''' than through Visible or Show.
''' </summary>
Public Class NorlanorSip
    Inherits Form

#Region " Public Properties "

    ''' <summary>
    ''' Requested panel type; m_CurrentMode is the live layout derived from it, and that layout can
    ''' later move among the alpha layers without this field changing.
    ''' </summary>
    Private m_SIPType As SipType
    ''' <summary>
    ''' Setting the type resets the live layout, so ShowStandard always lands on the lowercase Alpha
    ''' layer and any caps, accented or symbol state is lost. The three date and time types share
    ''' the DateTime layout and differ only in which keys DrawBuffer blanks and FindKeyIndexByPoint
    ''' rejects.
    ''' </summary>
    Public Property SipType() As SipType
        Get
            Return m_SIPType
        End Get
        Set(ByVal value As SipType)
            m_SIPType = value
            Select Case m_SIPType
                Case SipType.ShowStandard
                    m_CurrentMode = SIPMode.Alpha
                Case SipType.ShowNumeric
                    m_CurrentMode = SIPMode.Numeric
                Case SipType.ShowDate, SipType.ShowTime, SipType.ShowDateTime
                    m_CurrentMode = SIPMode.DateTime
                Case SipType.ShowSignature
                    m_CurrentMode = SIPMode.Signature
                ' The read-only signature type shares the pad layout but turns capture off.
                ' ShowSignature does not turn capture on here; that happens in the SignatureData
                ' setter when the data is empty.
                Case SipType.ShowSignatureReadOnly
                    m_CurrentMode = SIPMode.Signature
                    m_sig_isCaptureOn = False
            End Select

            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Text box that receives each date change through OnSelectedDateChanged and is emptied by the
    ''' date Delete key. When it is Nothing, the date keys still change SelectedDate but nothing is
    ''' written out.
    ''' </summary>
    Friend Property LinkedDateControl() As UIEditingTextBox
        Get
            Return m_linkedDateControl
        End Get
        Set(ByVal value As UIEditingTextBox)
            m_linkedDateControl = value
        End Set
    End Property

    ''' <summary>
    ''' Custom format for the linked control's text. The constructor sets it to an empty string, and
    ''' an empty value makes OnSelectedDateChanged choose a standard format from SipType instead.
    ''' </summary>
    Public Property DateFormatString() As String
        Get
            Return m_DateFormatString
        End Get
        Set(ByVal value As String)
            m_DateFormatString = value
        End Set
    End Property

    ''' <summary>
    ''' Encoded signature string. DrawSignature renders it, and EncodeSigData and the data-source
    ''' methods produce and store it.
    ''' </summary>
    Private m_signatureData As String
    ''' <summary>
    ''' Setting the value discards any points captured so far and marks the pad bitmap dirty, so the
    ''' next paint re-renders it through DrawSignature. In ShowSignature mode capture turns on
    ''' exactly when the new value is empty: assigning an empty string readies the pad for a new
    ''' signature, and assigning stored data freezes it.
    ''' </summary>
    Public Property SignatureData() As String
        Get
            Return m_signatureData
        End Get
        Set(ByVal value As String)
            m_signatureData = value
            ' Only ShowSignature re-evaluates capture, so a read-only pad stays frozen whatever
            ' data is assigned, and other types leave the flag as it was.
            If m_SIPType = SipType.ShowSignature Then
                m_sig_isCaptureOn = String.IsNullOrEmpty(m_signatureData)
            End If
            ' Points captured before the assignment are dropped and never merged with the new
            ' data.
            m_sig_currentMove = 0
            m_sig_isBufferDirty = True
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Object whose property, named by SignaturePropertyName, holds the signature. Setting either
    ''' of the two properties reloads the pad, so setting only one of them while the other is unset
    ''' loads nothing.
    ''' </summary>
    Public Property SignatureDataSource() As Object
        Get
            Return m_signatureDataSource
        End Get
        Set(ByVal value As Object)
            m_signatureDataSource = value
            GetSignatureFromDataSource()
        End Set
    End Property

    ''' <summary>
    ''' Reloads the pad just as SignatureDataSource does. With AutoClearInvalidSignature on, either
    ''' setter empties the pad instead of loading, so the flag changes the result only if it is set
    ''' before the source and the name.
    ''' </summary>
    Public Property SignaturePropertyName() As String
        Get
            Return m_signaturePropertyName
        End Get
        Set(ByVal value As String)
            m_signaturePropertyName = value
            GetSignatureFromDataSource()
        End Set
    End Property

    ''' <summary>
    ''' Refreshed after a signature is written to the data source, so it can redraw from the new
    ''' value; Nothing skips the refresh.
    ''' </summary>
    Public Property LinkedSignatureControl() As Control
        Get
            Return m_linkedSignatureControl
        End Get
        Set(ByVal value As Control)
            m_linkedSignatureControl = value
        End Set
    End Property

    ''' <summary>
    ''' When on, GetSignatureFromDataSource clears the pad instead of reading the bound property.
    ''' </summary>
    Public Property AutoClearInvalidSignature() As Boolean
        Get
            Return m_autoClearInvalidSignature
        End Get
        Set(ByVal value As Boolean)
            m_autoClearInvalidSignature = value
        End Set
    End Property

    Private m_selectedDate As DateTime
    ''' <summary>
    ''' Seconds and smaller parts are dropped, so 14:35:52 is stored as 14:35:00. A value that
    ''' NullUtil.IsLogicalNull reports as null is replaced by the current time, trimmed the same
    ''' way. Every set runs OnSelectedDateChanged, which repaints and writes into the linked control
    ''' even when the value is unchanged.
    ''' </summary>
    Public Property SelectedDate() As DateTime
        Get
            Return m_selectedDate
        End Get
        Set(ByVal value As DateTime)
            If CObj(value) IsNot Nothing AndAlso Not NullUtil.IsLogicalNull(value) Then
                m_selectedDate = New DateTime(value.Year, value.Month, value.Day, value.Hour, value.Minute, 0)
            Else
                Dim dt As DateTime = DateTime.Now
                m_selectedDate = New DateTime(dt.Year, dt.Month, dt.Day, dt.Hour, dt.Minute, 0)
            End If
            OnSelectedDateChanged()
        End Set
    End Property

    ''' <summary>
    ''' Shadows the base property to mean visibility: reading returns Visible, and writing hides the
    ''' form or shows it through the shadowed Show below. Writing the current value returns at once
    ''' without raising anything. Otherwise any pending mouse-hold repeat stops first, so a held
    ''' date key cannot keep stepping while hidden. EnabledChanged is then raised by hand, even
    ''' though the base Enabled flag itself never changes.
    ''' </summary>
    Public Shadows Property Enabled() As Boolean
        Get
            Return MyBase.Visible
        End Get
        Set(ByVal value As Boolean)
            If value = MyBase.Visible Then Return

            m_tmrMouseHold.Enabled = False

            If Not value Then
                Me.Hide()
            Else
                Me.Show()
            End If

            MyBase.OnEnabledChanged(EventArgs.Empty)
        End Set
    End Property

#End Region

#Region " Private Declarations "

    ''' <summary>
    ''' Sound file name passed to DeviceManager.AUDIO_PlayWav for every character key, every numeric
    ''' key and every date step.
    ''' </summary>
    Private Const AUDIO_KEYBOARD As String = "norlanor_keyboard.wav"
    Private Const KEY_INDEX_CLOSE As Integer = 0
    Private Const KEY_INDEX_BACK As Integer = 1
    Private Const KEY_INDEX_ENTER As Integer = 2
    Private Const KEY_INDEX_LEFT As Integer = 3
    Private Const KEY_INDEX_RIGHT As Integer = 4
    Private Const KEY_INDEX_CAPS As Integer = 5
    Private Const KEY_INDEX_MODE_LEFT As Integer = 6
    Private Const KEY_INDEX_MODE_RIGHT As Integer = 7
    Private Const KEY_INDEX_SPACE As Integer = 8

    ''' <summary>
    ''' Alpha through AlphaSymbolCaps have the values 0 to 5 and are used directly as the first
    ''' index of m_textAlphaKey. Each layer's numeric value must therefore match the row its labels
    ''' were written to in InitializeKeyText. Each even value is a lowercase layer, and the next odd
    ''' value is the caps version of the same layer.
    ''' </summary>
    Private Enum SIPMode
        Alpha = 0
        AlphaCaps = 1
        AlphaExtended = 2
        AlphaExtendedCaps = 3
        AlphaSymbol = 4
        AlphaSymbolCaps = 5
        Numeric = 6
        DateTime = 7
        Signature = 9
    End Enum

    Private m_CurrentMask As EditMask

    ''' <summary>
    ''' Back buffer composed on every paint; m_bmpAlpha, m_bmpNumeric, m_bmpDate and m_bmpSig are
    ''' the per-layout bitmaps copied into it. All five are the size of m_rectKeyboard and are
    ''' recreated on each size change.
    ''' </summary>
    Private m_bmpBuffer As Bitmap
    Private m_bmpAlpha As Bitmap
    Private m_bmpNumeric As Bitmap
    Private m_bmpDate As Bitmap
    ''' <summary>
    ''' Unlike the other layout bitmaps it holds live content: the pad and the strokes drawn through
    ''' m_sig_gxBuffer, which stays open on it between paints.
    ''' </summary>
    Private m_bmpSig As Bitmap

    ''' <summary>
    ''' Colour-key attributes shared by every DrawImage call that draws a key image.
    ''' </summary>
    Private m_ia As Imaging.ImageAttributes
    ''' <summary>
    ''' Fonts are recreated on each size change at fixed point sizes. The alpha letters use
    ''' m_fontAlpha, the two mode keys m_fontAlphaMode, the digits m_fontNumeric, the point and
    ''' minus m_fontNumericSymbol, and the date values m_fontDatePrimary.
    ''' </summary>
    Private m_fontAlpha As Font
    Private m_fontAlphaMode As Font
    Private m_fontNumeric As Font
    Private m_fontNumericSymbol As Font
    Private m_fontDatePrimary As Font
    Private m_fontDateSecondary As Font
    Private m_brushKeyFore As SolidBrush
    ''' <summary>
    ''' Yellow pen, 8 pixels wide, drawn around the pressed key and the active caps key, always
    ''' clipped to that key's own rectangle.
    ''' </summary>
    Private m_penHilight As Pen
    Private m_penSig As Pen

    ''' <summary>
    ''' The whole client area at origin 0,0; every layout rectangle is computed from it.
    ''' </summary>
    Private m_rectKeyboard As Rectangle
    ''' <summary>
    ''' Holds 37 alpha keys. Keys 0-9 form the first row, and 10-18 and 19-27 the next two rows.
    ''' Keys 28 and 29 sit in column 9 of rows two and three, and 30-36 form the bottom row.
    ''' </summary>
    Private m_rectAlphaKeys(36) As Rectangle
    ''' <summary>
    ''' Holds 17 numeric keys, indexed like m_textNumericKey: 0-9 are the digits, 10 and 11 the
    ''' point and minus, and 12-16 left, backspace, right, enter and close.
    ''' </summary>
    Private m_rectNumericKeys(16) As Rectangle
    ''' <summary>
    ''' Holds 15 date keys. Even indices 0-10 are the plus keys and odd indices 1-11 the minus keys,
    ''' for day, month, year, hour, minute and AM/PM; then come 12 delete, 13 today and 14 close.
    ''' </summary>
    Private m_rectDateKeys(14) As Rectangle
    ''' <summary>
    ''' Value cells above the plus keys: 0-2 hold day, month and year, 3 the hour, 4 the minute and
    ''' 5 the AM/PM designator.
    ''' </summary>
    Private m_rectDateValues(6) As Rectangle
    ''' <summary>
    ''' Clear, enter and close, copied from numeric keys 13, 15 and 16.
    ''' </summary>
    Private m_rectSigKeys(3) As Rectangle
    Private m_rectTimeSeperator As Rectangle
    Private m_rectDayLabel As Rectangle
    ''' <summary>
    ''' Drawing area of the signature pad; captured points are stored relative to its top-left
    ''' corner.
    ''' </summary>
    Private m_rectSignature As Rectangle

    Private m_textNumericKey(16) As String
    ''' <summary>
    ''' Key text indexed by SIPMode layer and key index. Tokens in braces are commands handled by
    ''' OnKeyClicked or SendKeyStroke, and the rest are characters to type.
    ''' </summary>
    Private m_textAlphaKey(5, 36) As String

    ''' <summary>
    ''' Repeats date steps while a plus or minus key is held. It starts at 700 ms, and the Tick
    ''' handler shortens the interval after the first repeat.
    ''' </summary>
    Private m_tmrMouseHold As Timer

    ''' <summary>
    ''' DateInterval value and signed step that the hold timer passes to AdjustDate; both are set in
    ''' OnMouseDown.
    ''' </summary>
    Private m_mouseHoldInterval As Integer
    Private m_mouseHoldIncrement As Integer

    ''' <summary>
    ''' Both start at -1 so that the first OnResize always sees a new size and builds the layout.
    ''' </summary>
    Private m_PrevWidth As Integer = -1
    Private m_PrevHeight As Integer = -1
    ''' <summary>
    ''' Width divided by height; values above 4 and above 3 select the wider key image sets.
    ''' </summary>
    Private m_AspectRatio As Double

    Private m_CurrentMode As SIPMode
    ''' <summary>
    ''' Index of the pressed key in the current layout's arrays, or -1 when no key is pressed.
    ''' </summary>
    Private m_selectedKeyIndex As Integer = -1
    Private m_linkedDateControl As UIEditingTextBox
    Private m_DateFormatString As String
    Private m_signatureDataSource As Object
    Private m_signaturePropertyName As String
    Private m_linkedSignatureControl As Control

    Private m_autoClearInvalidSignature As Boolean

    ''' <summary>
    ''' Last captured pad point, relative to m_rectSignature, used as the start of the next stroke
    ''' segment.
    ''' </summary>
    Private m_sig_oldX As Integer
    Private m_sig_oldY As Integer
    ''' <summary>
    ''' Count of captured points, and also the next free slot in m_sig_ayX and m_sig_ayY.
    ''' </summary>
    Private m_sig_currentMove As Integer
    ''' <summary>
    ''' X and Y of each captured point, divided by the screen scale factor. Writes happen only while
    ''' the count is below m_sig_maxPoints, so with 1000 the slots used are 0 to 999.
    ''' </summary>
    Private m_sig_ayX(1000) As Integer
    Private m_sig_ayY(1000) As Integer
    Private m_sig_IsMouseDown As Boolean
    ''' <summary>
    ''' The pad accepts strokes only while this flag is on.
    ''' </summary>
    Private m_sig_isCaptureOn As Boolean
    Private m_sig_isImageFlipped As Boolean
    Private m_sig_zoomFactor As Integer = 1
    ''' <summary>
    ''' Capture limit. Because each write happens only below this count, it can be at most 1001, the
    ''' length of the point arrays.
    ''' </summary>
    Private m_sig_maxPoints As Integer = 1000
    ''' <summary>
    ''' When set, the next DrawBuffer in signature mode repaints the pad from m_signatureData
    ''' through DrawSignature before copying m_bmpSig.
    ''' </summary>
    Private m_sig_isBufferDirty As Boolean = True
    ''' <summary>
    ''' Graphics kept open on m_bmpSig, so OnMouseMove can add stroke segments without rebuilding
    ''' the bitmap.
    ''' </summary>
    Private m_sig_gxBuffer As Graphics

#End Region

#Region " Construction / Initialization "

    ''' <summary>
    ''' Sets up only the state that does not depend on size: key text, the colour key, the trimmed
    ''' current date and the hold timer. Rectangles, fonts and bitmaps wait for OnResize.
    ''' </summary>
    Public Sub New()
        m_ia = New Imaging.ImageAttributes()
        ' Pixels of exactly this colour in the key images are drawn transparent, so the layout
        ' background shows around the key shapes.
        m_ia.SetColorKey(Color.FromArgb(255, 0, 128), Color.FromArgb(255, 0, 128))

        InitializeKeyText()

        Me.FormBorderStyle = FormBorderStyle.None
        ' Shown where its Bounds say, as on Windows CE.
        Me.StartPosition = FormStartPosition.Manual

        Dim dt As DateTime = DateTime.Now
        ' Uses the same minute-precision rule as the SelectedDate setter, but sets the field
        ' directly so no linked control is touched during construction.
        m_selectedDate = New DateTime(dt.Year, dt.Month, dt.Day, dt.Hour, dt.Minute, 0)
        ' Empty rather than Nothing, so OnSelectedDateChanged can read its Length and
        ' DrawSignature sees no signature.
        m_DateFormatString = ""
        m_signatureData = ""

        m_tmrMouseHold = New Timer
        ' The first repeat of a held date key comes after 700 ms; OnMouseUp and OnMouseMove
        ' restore this value whenever a hold ends.
        m_tmrMouseHold.Interval = 700
        ' The handler is attached by hand because the timer is created in code rather than
        ' declared WithEvents.
        AddHandler m_tmrMouseHold.Tick, AddressOf m_tmrMouseHold_Tick

    End Sub

    ''' <summary>
    ''' Computes every layout's key rectangles from m_rectKeyboard. It must run before
    ''' InitializeBuffers, which draws key images into these rectangles. Each layout has fixed
    ''' metrics for common panel sizes and a proportional fallback for other sizes.
    ''' </summary>
    Private Sub InitializeRectangles()
        Dim nRowHeight As Integer
        Dim nRowStart As Integer
        Dim nRowSpace As Integer
        ' The alpha layout uses four rows, with fixed metrics for heights 106 and 212; height 106
        ' gives rows 24 high at Y 2, 28, 54 and 80. Other heights split into four equal rows, so
        ' 101 gives rows of 25 starting at 1. Since that remainder is at most 3, dividing it by 5
        ' always leaves the spacing at 0.
        If m_rectKeyboard.Height = 106 Then
            nRowHeight = 24
            nRowStart = m_rectKeyboard.Y + 2
            nRowSpace = 2
        ElseIf m_rectKeyboard.Height = 212 Then
            nRowHeight = 48
            nRowStart = m_rectKeyboard.Y + 4
            nRowSpace = 4
        Else
            Dim nRowSpaceRemainder As Integer = m_rectKeyboard.Height Mod 4
            nRowHeight = (m_rectKeyboard.Height - nRowSpaceRemainder) \ 4
            nRowSpace = nRowSpaceRemainder \ 5
            nRowStart = nRowSpace + m_rectKeyboard.Height - (nRowHeight * 4) - (nRowSpace * 4)
        End If

        'Alpha Modes
        Dim nColWidth As Integer = m_rectKeyboard.Width \ 10
        ' Ten equal columns, centred by half the leftover width; a width of 245 gives columns 24
        ' wide starting at X 2.
        Dim nColStart As Integer = (m_rectKeyboard.Width Mod 10) \ 2
        Dim nColSpace As Integer = 0

        Dim nRowOffset As Integer = nRowStart

        Dim i As Integer

        'Draw Row 1
        For i = 0 To 9
            m_rectAlphaKeys(i) = New Rectangle(nColStart + (nColWidth * i) + (nColSpace * i), _
                                        nRowOffset, nColWidth, nRowHeight)
        Next i

        'Draw Row 2
        nRowOffset = nRowOffset + nRowHeight + nRowSpace

        For i = 0 To 8
            m_rectAlphaKeys(i + 10) = New Rectangle(nColStart + (nColWidth * i) + (nColSpace * i), _
                                        nRowOffset, nColWidth, nRowHeight)
        Next i

        'Draw Row 3
        nRowOffset = nRowOffset + nRowHeight + nRowSpace

        For i = 0 To 8
            m_rectAlphaKeys(i + 19) = New Rectangle(nColStart + (nColWidth * i) + (nColSpace * i), _
                                        nRowOffset, nColWidth, nRowHeight)
        Next i

        'Draw Row 4
        nRowOffset = nRowStart + nRowHeight + nRowSpace

        ' Resetting to the second row's Y puts backspace (28) in column 9 of row two and enter
        ' (29) in column 9 of row three, beside the nine-key rows.
        m_rectAlphaKeys(28) = New Rectangle(nColStart + (nColWidth * 9) + (nColSpace * 9), _
                                        nRowOffset, nColWidth, nRowHeight)

        'Draw Row 5
        nRowOffset = nRowOffset + nRowHeight + nRowSpace

        m_rectAlphaKeys(29) = New Rectangle(nColStart + (nColWidth * 9) + (nColSpace * 9), _
                                        nRowOffset, nColWidth, nRowHeight)
        'Draw Row 6
        nRowOffset = nRowOffset + nRowHeight + nRowSpace

        ' Two further steps from row three reach the bottom row. It holds caps at column 0, three
        ' double-width keys at columns 1-2, 3-4 and 5-6 (accented, space, symbol), then left,
        ' right and close in columns 7-9.
        m_rectAlphaKeys(30) = New Rectangle(nColStart + (nColWidth * 0) + (nColSpace * 0), _
                                        nRowOffset, nColWidth, nRowHeight)
        m_rectAlphaKeys(31) = New Rectangle(nColStart + (nColWidth * 1) + (nColSpace * 1), _
                                        nRowOffset, (nColWidth * 2) + nColSpace, nRowHeight)
        m_rectAlphaKeys(32) = New Rectangle(nColStart + (nColWidth * 3) + (nColSpace * 3), _
                                        nRowOffset, (nColWidth * 2) + nColSpace, nRowHeight)
        m_rectAlphaKeys(33) = New Rectangle(nColStart + (nColWidth * 5) + (nColSpace * 5), _
                                        nRowOffset, (nColWidth * 2) + nColSpace, nRowHeight)
        m_rectAlphaKeys(34) = New Rectangle(nColStart + (nColWidth * 7) + (nColSpace * 7), _
                                        nRowOffset, nColWidth, nRowHeight)
        m_rectAlphaKeys(35) = New Rectangle(nColStart + (nColWidth * 8) + (nColSpace * 8), _
                                        nRowOffset, nColWidth, nRowHeight)
        m_rectAlphaKeys(36) = New Rectangle(nColStart + (nColWidth * 9) + (nColSpace * 9), _
                                        nRowOffset, nColWidth, nRowHeight)
        Dim nColHeight As Integer
        Dim nColStart0 As Integer
        Dim nColSpace0 As Integer
        ' The numeric and signature layouts use three rows: heights 106 and 212 get row heights of
        ' 35 and 70. Other heights split into thirds with the leftover as a top margin, so 100
        ' gives rows of 33 starting at 1.
        If m_rectKeyboard.Height = 106 Then
            nColHeight = 35
            nColStart0 = m_rectKeyboard.Y + 1
            nColSpace0 = 0
        ElseIf m_rectKeyboard.Height = 212 Then
            nColHeight = 70
            nColStart0 = m_rectKeyboard.Y + 2
            nColSpace0 = 0
        Else
            Dim nColRemainder0 As Integer = m_rectKeyboard.Height Mod 3
            nColHeight = (m_rectKeyboard.Height - nColRemainder0) \ 3
            nColSpace0 = nColRemainder0 \ 4
            nColStart0 = nColSpace0 + m_rectKeyboard.Height - (nColHeight * 3) - (nColSpace0 * 3)
        End If

        Dim nRowWidth0 As Integer
        Dim nRowStart0 As Integer
        Dim nRowSpace0 As Integer
        ' Six numeric columns, with fixed widths for common panel widths. Other widths use the
        ' width divided by six, with the remainder as a left margin, so 300 gives columns 50 wide
        ' from X 0.
        Select Case m_rectKeyboard.Width
            Case 240
                nRowWidth0 = 40
                nRowStart0 = m_rectKeyboard.X
                nRowSpace0 = 0
            Case 480
                nRowWidth0 = 80
                nRowStart0 = m_rectKeyboard.X
                nRowSpace0 = 0
            Case 320
                nRowWidth0 = 53
                nRowStart0 = m_rectKeyboard.X + 1
                nRowSpace0 = 0
            Case 640
                nRowWidth0 = 106
                nRowStart0 = m_rectKeyboard.X + 1
                nRowSpace0 = 0
            Case 800
                nRowWidth0 = 133
                nRowStart0 = m_rectKeyboard.X + 1
                nRowSpace0 = 0
            Case Else
                Dim nRowRemainder0 As Integer = m_rectKeyboard.Width Mod 6
                nRowWidth0 = (m_rectKeyboard.Width - nRowRemainder0) \ 6
                nRowSpace0 = nRowRemainder0 \ 7
                nRowStart0 = nRowSpace0 + m_rectKeyboard.Width - (nRowWidth0 * 6) - (nRowSpace0 * 6)

        End Select

        'Draw Numeric
        m_rectNumericKeys(0) = GenerateButtonRectangle(2, 3, nRowStart0, nColStart0, _
                                            nRowSpace0, nColSpace0, nRowWidth0, nColHeight)
        ' GenerateButtonRectangle takes the row first, then the column. Digits 1-9 fill columns
        ' 0-2 like a phone pad, 0 sits at row 2 column 3 below the point and minus, and column 4
        ' of row 2 stays empty. On a 240x106 panel key 0 is at X 120, Y 71, 40 wide and 35 high.
        m_rectNumericKeys(1) = GenerateButtonRectangle(0, 0, nRowStart0, nColStart0, _
                                            nRowSpace0, nColSpace0, nRowWidth0, nColHeight)
        m_rectNumericKeys(2) = GenerateButtonRectangle(0, 1, nRowStart0, nColStart0, _
                                            nRowSpace0, nColSpace0, nRowWidth0, nColHeight)
        m_rectNumericKeys(3) = GenerateButtonRectangle(0, 2, nRowStart0, nColStart0, _
                                            nRowSpace0, nColSpace0, nRowWidth0, nColHeight)
        m_rectNumericKeys(4) = GenerateButtonRectangle(1, 0, nRowStart0, nColStart0, _
                                            nRowSpace0, nColSpace0, nRowWidth0, nColHeight)
        m_rectNumericKeys(5) = GenerateButtonRectangle(1, 1, nRowStart0, nColStart0, _
                                            nRowSpace0, nColSpace0, nRowWidth0, nColHeight)
        m_rectNumericKeys(6) = GenerateButtonRectangle(1, 2, nRowStart0, nColStart0, _
                                            nRowSpace0, nColSpace0, nRowWidth0, nColHeight)
        m_rectNumericKeys(7) = GenerateButtonRectangle(2, 0, nRowStart0, nColStart0, _
                                            nRowSpace0, nColSpace0, nRowWidth0, nColHeight)
        m_rectNumericKeys(8) = GenerateButtonRectangle(2, 1, nRowStart0, nColStart0, _
                                            nRowSpace0, nColSpace0, nRowWidth0, nColHeight)
        m_rectNumericKeys(9) = GenerateButtonRectangle(2, 2, nRowStart0, nColStart0, _
                                            nRowSpace0, nColSpace0, nRowWidth0, nColHeight)
        m_rectNumericKeys(10) = GenerateButtonRectangle(0, 3, nRowStart0, nColStart0, _
                                            nRowSpace0, nColSpace0, nRowWidth0, nColHeight)
        m_rectNumericKeys(11) = GenerateButtonRectangle(1, 3, nRowStart0, nColStart0, _
                                            nRowSpace0, nColSpace0, nRowWidth0, nColHeight)
        ' The command keys fill columns 4 and 5: left and backspace on row 0, right and enter on
        ' row 1, and close at row 2 column 5.
        m_rectNumericKeys(12) = GenerateButtonRectangle(0, 4, nRowStart0, nColStart0, _
                                            nRowSpace0, nColSpace0, nRowWidth0, nColHeight)
        m_rectNumericKeys(13) = GenerateButtonRectangle(0, 5, nRowStart0, nColStart0, _
                                            nRowSpace0, nColSpace0, nRowWidth0, nColHeight)
        m_rectNumericKeys(14) = GenerateButtonRectangle(1, 4, nRowStart0, nColStart0, _
                                            nRowSpace0, nColSpace0, nRowWidth0, nColHeight)
        m_rectNumericKeys(15) = GenerateButtonRectangle(1, 5, nRowStart0, nColStart0, _
                                            nRowSpace0, nColSpace0, nRowWidth0, nColHeight)
        m_rectNumericKeys(16) = GenerateButtonRectangle(2, 5, nRowStart0, nColStart0, _
                                            nRowSpace0, nColSpace0, nRowWidth0, nColHeight)

        'Draw Date
        Dim nRowHeight2 As Integer
        Dim nRowStart2 As Integer
        Dim nRowSpace2 As Integer
        ' The date layout has three rows: the first for values, the next two for the plus and
        ' minus keys. Height 106 gives rows 32 high with a gap of 5, at Y 0, 37 and 74. Other
        ' heights start at 0, with half the remainder of a division by three as the gap.
        If m_rectKeyboard.Height = 106 Then
            nRowHeight2 = 32
            nRowStart2 = m_rectKeyboard.Y
            nRowSpace2 = 5
        ElseIf m_rectKeyboard.Height = 212 Then
            nRowHeight2 = 64
            nRowStart2 = m_rectKeyboard.Y
            nRowSpace2 = 10
        Else
            Dim nRowSpaceRemainder As Integer = m_rectKeyboard.Height Mod 3
            nRowHeight2 = (m_rectKeyboard.Height - nRowSpaceRemainder) \ 3
            nRowSpace2 = nRowSpaceRemainder \ 2
            nRowStart2 = 0
        End If

        Dim nColWidth2 As Integer
        Dim nColStart2 As Integer
        Dim nColSpace2 As Integer
        Dim nColSpace1 As Integer

        ' Seven date columns. nColSpace2 separates neighbouring columns, and nColSpace1 adds an
        ' extra gap between the date group (columns 0-2) and the time group (columns 3-5). At
        ' width 240 the columns are 32 wide, so column 3 starts at 106 and column 6 at 208, ending
        ' exactly at 240. Other widths use a seventh of the width, with the remainder as the group
        ' gap.
        If m_rectKeyboard.Width = 240 Then
            nColWidth2 = 32
            nColStart2 = 0
            nColSpace2 = 2
            nColSpace1 = 6
        ElseIf m_rectKeyboard.Width = 480 Then
            nColWidth2 = 64
            nColStart2 = 0
            nColSpace2 = 4
            nColSpace1 = 12
        ElseIf m_rectKeyboard.Width = 320 Then
            nColWidth2 = 32
            nColStart2 = 0
            nColSpace2 = 12
            nColSpace1 = 24
        ElseIf m_rectKeyboard.Width = 640 Then
            nColWidth2 = 64
            nColStart2 = 0
            nColSpace2 = 24
            nColSpace1 = 48
        ElseIf m_rectKeyboard.Width = 800 Then
            nColWidth2 = 96
            nColStart2 = 0
            nColSpace2 = 20
            nColSpace1 = 28
        Else
            nColWidth2 = m_rectKeyboard.Width \ 7
            nColStart2 = 0
            nColSpace2 = 0
            nColSpace1 = m_rectKeyboard.Width Mod 7
        End If

        'Draw Row 1 
        m_rectDateKeys(0) = New Rectangle(nColStart2, nRowStart2 + nRowHeight2 + nRowSpace2, nColWidth2, nRowHeight2)
        ' Each field has its plus key on row one at an even index and its minus key directly below
        ' at the next odd index; OnMouseDown and OnKeyClicked rely on that pairing.
        m_rectDateKeys(1) = New Rectangle(nColStart2, nRowStart2 + nRowHeight2 * 2 + nRowSpace2 * 2, nColWidth2, nRowHeight2)
        m_rectDateKeys(2) = New Rectangle(nColStart2 + nColWidth2 + nColSpace2, nRowStart2 + nRowHeight2 + nRowSpace2, nColWidth2, nRowHeight2)
        m_rectDateKeys(3) = New Rectangle(nColStart2 + nColWidth2 + nColSpace2, nRowStart2 + nRowHeight2 * 2 + nRowSpace2 * 2, nColWidth2, nRowHeight2)
        m_rectDateKeys(4) = New Rectangle(nColStart2 + nColWidth2 * 2 + nColSpace2 * 2, nRowStart2 + nRowHeight2 + nRowSpace2, nColWidth2, nRowHeight2)
        m_rectDateKeys(5) = New Rectangle(nColStart2 + nColWidth2 * 2 + nColSpace2 * 2, nRowStart2 + nRowHeight2 * 2 + nRowSpace2 * 2, nColWidth2, nRowHeight2)
        m_rectDateKeys(6) = New Rectangle(nColStart2 + nColWidth2 * 3 + nColSpace2 * 2 + nColSpace1, nRowStart2 + nRowHeight2 + nRowSpace2, nColWidth2, nRowHeight2)
        m_rectDateKeys(7) = New Rectangle(nColStart2 + nColWidth2 * 3 + nColSpace2 * 2 + nColSpace1, nRowStart2 + nRowHeight2 * 2 + nRowSpace2 * 2, nColWidth2, nRowHeight2)
        m_rectDateKeys(8) = New Rectangle(nColStart2 + nColWidth2 * 4 + nColSpace2 * 3 + nColSpace1, nRowStart2 + nRowHeight2 + nRowSpace2, nColWidth2, nRowHeight2)
        m_rectDateKeys(9) = New Rectangle(nColStart2 + nColWidth2 * 4 + nColSpace2 * 3 + nColSpace1, nRowStart2 + nRowHeight2 * 2 + nRowSpace2 * 2, nColWidth2, nRowHeight2)
        m_rectDateKeys(10) = New Rectangle(nColStart2 + nColWidth2 * 5 + nColSpace2 * 4 + nColSpace1, nRowStart2 + nRowHeight2 + nRowSpace2, nColWidth2, nRowHeight2)
        m_rectDateKeys(11) = New Rectangle(nColStart2 + nColWidth2 * 5 + nColSpace2 * 4 + nColSpace1, nRowStart2 + nRowHeight2 * 2 + nRowSpace2 * 2, nColWidth2, nRowHeight2)
        ' Column 6 holds delete on the value row, with today and close below it.
        m_rectDateKeys(12) = New Rectangle(nColStart2 + nColWidth2 * 6 + nColSpace2 * 5 + nColSpace1, nRowStart2, nColWidth2, nRowHeight2)
        m_rectDateKeys(13) = New Rectangle(nColStart2 + nColWidth2 * 6 + nColSpace2 * 5 + nColSpace1, nRowStart2 + nRowHeight2 + nRowSpace2, nColWidth2, nRowHeight2)
        m_rectDateKeys(14) = New Rectangle(nColStart2 + nColWidth2 * 6 + nColSpace2 * 5 + nColSpace1, nRowStart2 + nRowHeight2 * 2 + nRowSpace2 * 2, nColWidth2, nRowHeight2)

        ' The weekday label spans the three date columns across the top of the value row, inset a
        ' quarter column. DrawBuffer writes the day name at its top left and the numbers
        ' bottom-centred in the cells, so both share the row.
        m_rectDayLabel = New Rectangle(nColStart2 + nColWidth2 \ 4, nRowStart2 + 2, nColWidth2 * 3 + nColSpace2 * 2, nRowHeight2 - 4)

        ' The time separator spans the hour and minute cells, so its text is centred between them.
        m_rectTimeSeperator = New Rectangle(m_rectDateKeys(6).X, nRowStart2, nColWidth2 * 2 + nColSpace2, nRowHeight2)

        m_rectDateValues(0) = New Rectangle(nColStart2, nRowStart2, nColWidth2, nRowHeight2)
        m_rectDateValues(1) = New Rectangle(nColStart2 + nColWidth2 + nColSpace2, nRowStart2, nColWidth2, nRowHeight2)
        ' The year cell is two gaps wider than the others and starts one gap left of its key
        ' column.
        m_rectDateValues(2) = New Rectangle(nColStart2 + nColWidth2 * 2 + nColSpace2, nRowStart2, nColWidth2 + nColSpace2 * 2, nRowHeight2)
        m_rectDateValues(3) = New Rectangle(nColStart2 + nColWidth2 * 3 + nColSpace2 * 2 + nColSpace1, nRowStart2, nColWidth2, nRowHeight2)
        m_rectDateValues(4) = New Rectangle(nColStart2 + nColWidth2 * 4 + nColSpace2 * 3 + nColSpace1, nRowStart2, nColWidth2, nRowHeight2)
        m_rectDateValues(5) = New Rectangle(nColStart2 + nColWidth2 * 5 + nColSpace2 * 4 + nColSpace1, nRowStart2, nColWidth2, nRowHeight2)

        'Draw Signature
        m_rectSigKeys(0) = m_rectNumericKeys(13) 'Clear
        ' The signature keys reuse the numeric keypad's right column, so they stay where numeric
        ' backspace, enter and close are.
        m_rectSigKeys(1) = m_rectNumericKeys(15) 'Enter
        m_rectSigKeys(2) = m_rectNumericKeys(16) 'Close

        ' The pad fills the space left of those keys, less two date gaps, capped at scaled limits.
        ' On a 240x106 panel, with the caps not applying, it is 196 by 98 at X 2, Y 3.
        Dim sigWidth As Integer = m_rectSigKeys(0).Left - (nColSpace2 * 2)
        Dim sigHeight As Integer = m_rectKeyboard.Height - 8

        If sigWidth > NorlanorDraw.ScaleCoordinate(1200) Then sigWidth = NorlanorDraw.ScaleCoordinate(1200)
        If sigHeight > NorlanorDraw.ScaleCoordinate(600) Then sigHeight = NorlanorDraw.ScaleCoordinate(600)

        m_rectSignature = New Rectangle(nColSpace2, (m_rectKeyboard.Height - sigHeight) \ 2 + m_rectKeyboard.Y - 1, sigWidth, sigHeight)

    End Sub

    ''' <summary>
    ''' Places cell Row, Col of a grid. X is XStart plus Col cell widths and gaps, and Y is YStart
    ''' plus Row heights and gaps. Row 1, column 2 with width 40, height 35, no gaps and starts 0
    ''' and 1 gives X 80, Y 36.
    ''' </summary>
    Private Function GenerateButtonRectangle(ByVal Row As Integer, ByVal Col As Integer, _
        ByVal XStart As Integer, ByVal YStart As Integer, ByVal XSpace As Integer, _
        ByVal YSpace As Integer, ByVal Width As Integer, ByVal Height As Integer) As Rectangle
        GenerateButtonRectangle = New Rectangle(XStart + (Col * Width) + (Col * XSpace), _
                            YStart + (Row * Height) + (Row * YSpace), Width, Height)
    End Function

    ''' <summary>
    ''' Fills the fixed label tables; the first index of m_textAlphaKey is the SIPMode value, and
    ''' the second is the alpha key index.
    ''' </summary>
    Private Sub InitializeKeyText()
        'Initial all modes with:
        Dim nCol As Integer = 0
        'Numeric
        For nCol = 0 To 9
            ' Entries 0-9 are the digits themselves, so the key index equals the digit it types.
            m_textNumericKey(nCol) = nCol.ToString
        Next nCol

        m_textNumericKey(10) = "."
        m_textNumericKey(11) = "-"

        ' SendKeyStroke matches the brace tokens literally. {CLOSE} never reaches it, because
        ' OnKeyClicked handles key 16 first.
        m_textNumericKey(12) = "{LEFT}"
        m_textNumericKey(13) = "{BACKSPACE}"
        m_textNumericKey(14) = "{RIGHT}"
        m_textNumericKey(15) = "{ENTER}"
        m_textNumericKey(16) = "{CLOSE}"

        'Alpha
        For nCol = 0 To 5
            ' Keys 27-36 are the same in all six layers except mode keys 31 and 33, whose labels
            ' name the layer they switch to. In the plain layers 31 shows accented samples and 33
            ' shows 123; inside the accented or symbol layer the matching key shows abc to return.
            m_textAlphaKey(nCol, 27) = "."
            m_textAlphaKey(nCol, 28) = "{BACKSPACE}"
            m_textAlphaKey(nCol, 29) = "{ENTER}"
            ' {CAPS} and the mode-key labels are never sent, because OnKeyClicked handles 30, 31
            ' and 33 itself; key 32 sends a space.
            m_textAlphaKey(nCol, 30) = "{CAPS}"
            m_textAlphaKey(nCol, 32) = " "
            m_textAlphaKey(nCol, 34) = "{LEFT}"
            m_textAlphaKey(nCol, 35) = "{RIGHT}"
            m_textAlphaKey(nCol, 36) = "{CLOSE}"
            Select Case nCol
                Case 0, 1
                    m_textAlphaKey(nCol, 31) = "àêü"
                    m_textAlphaKey(nCol, 33) = "123"
                Case 2, 3
                    m_textAlphaKey(nCol, 31) = "abc"
                    m_textAlphaKey(nCol, 33) = "123"
                Case 4, 5
                    m_textAlphaKey(nCol, 31) = "àêü"
                    m_textAlphaKey(nCol, 33) = "abc"
            End Select
        Next nCol

        ' Layers 0 and 1 are QWERTY in lower and upper case, with ? at 26 and the period at 27
        ' ending the third row.
        m_textAlphaKey(0, 0) = "q"
        m_textAlphaKey(0, 1) = "w"
        m_textAlphaKey(0, 2) = "e"
        m_textAlphaKey(0, 3) = "r"
        m_textAlphaKey(0, 4) = "t"
        m_textAlphaKey(0, 5) = "y"
        m_textAlphaKey(0, 6) = "u"
        m_textAlphaKey(0, 7) = "i"
        m_textAlphaKey(0, 8) = "o"
        m_textAlphaKey(0, 9) = "p"
        m_textAlphaKey(0, 10) = "a"
        m_textAlphaKey(0, 11) = "s"
        m_textAlphaKey(0, 12) = "d"
        m_textAlphaKey(0, 13) = "f"
        m_textAlphaKey(0, 14) = "g"
        m_textAlphaKey(0, 15) = "h"
        m_textAlphaKey(0, 16) = "j"
        m_textAlphaKey(0, 17) = "k"
        m_textAlphaKey(0, 18) = "l"
        m_textAlphaKey(0, 19) = "z"
        m_textAlphaKey(0, 20) = "x"
        m_textAlphaKey(0, 21) = "c"
        m_textAlphaKey(0, 22) = "v"
        m_textAlphaKey(0, 23) = "b"
        m_textAlphaKey(0, 24) = "n"
        m_textAlphaKey(0, 25) = "m"
        m_textAlphaKey(0, 26) = "?"

        m_textAlphaKey(1, 0) = "Q"
        m_textAlphaKey(1, 1) = "W"
        m_textAlphaKey(1, 2) = "E"
        m_textAlphaKey(1, 3) = "R"
        m_textAlphaKey(1, 4) = "T"
        m_textAlphaKey(1, 5) = "Y"
        m_textAlphaKey(1, 6) = "U"
        m_textAlphaKey(1, 7) = "I"
        m_textAlphaKey(1, 8) = "O"
        m_textAlphaKey(1, 9) = "P"
        m_textAlphaKey(1, 10) = "A"
        m_textAlphaKey(1, 11) = "S"
        m_textAlphaKey(1, 12) = "D"
        m_textAlphaKey(1, 13) = "F"
        m_textAlphaKey(1, 14) = "G"
        m_textAlphaKey(1, 15) = "H"
        m_textAlphaKey(1, 16) = "J"
        m_textAlphaKey(1, 17) = "K"
        m_textAlphaKey(1, 18) = "L"
        m_textAlphaKey(1, 19) = "Z"
        m_textAlphaKey(1, 20) = "X"
        m_textAlphaKey(1, 21) = "C"
        m_textAlphaKey(1, 22) = "V"
        m_textAlphaKey(1, 23) = "B"
        m_textAlphaKey(1, 24) = "N"
        m_textAlphaKey(1, 25) = "M"
        m_textAlphaKey(1, 26) = "?"

        ' Layers 2 and 3 place accented Latin letters on the 27 letter keys, in lower and upper
        ' case.
        m_textAlphaKey(2, 0) = "à"
        m_textAlphaKey(2, 1) = "á"
        m_textAlphaKey(2, 2) = "â"
        m_textAlphaKey(2, 3) = "ã"
        m_textAlphaKey(2, 4) = "ä"
        m_textAlphaKey(2, 5) = "å"
        m_textAlphaKey(2, 6) = "æ"
        m_textAlphaKey(2, 7) = "ç"
        m_textAlphaKey(2, 8) = "è"
        m_textAlphaKey(2, 9) = "é"
        m_textAlphaKey(2, 10) = "ê"
        m_textAlphaKey(2, 11) = "ë"
        m_textAlphaKey(2, 12) = "ì"
        m_textAlphaKey(2, 13) = "í"
        m_textAlphaKey(2, 14) = "î"
        m_textAlphaKey(2, 15) = "ï"
        m_textAlphaKey(2, 16) = "ñ"
        m_textAlphaKey(2, 17) = "ò"
        m_textAlphaKey(2, 18) = "ó"
        m_textAlphaKey(2, 19) = "ô"
        m_textAlphaKey(2, 20) = "õ"
        m_textAlphaKey(2, 21) = "ö"
        m_textAlphaKey(2, 22) = "ù"
        m_textAlphaKey(2, 23) = "ú"
        m_textAlphaKey(2, 24) = "û"
        m_textAlphaKey(2, 25) = "ü"
        m_textAlphaKey(2, 26) = "ý"

        m_textAlphaKey(3, 0) = "À"
        m_textAlphaKey(3, 1) = "Á"
        m_textAlphaKey(3, 2) = "Â"
        m_textAlphaKey(3, 3) = "Ã"
        m_textAlphaKey(3, 4) = "Ä"
        m_textAlphaKey(3, 5) = "Å"
        m_textAlphaKey(3, 6) = "Æ"
        m_textAlphaKey(3, 7) = "Ç"
        m_textAlphaKey(3, 8) = "È"
        m_textAlphaKey(3, 9) = "É"
        m_textAlphaKey(3, 10) = "Ê"
        m_textAlphaKey(3, 11) = "Ë"
        m_textAlphaKey(3, 12) = "Ì"
        m_textAlphaKey(3, 13) = "Í"
        m_textAlphaKey(3, 14) = "Î"
        m_textAlphaKey(3, 15) = "Ï"
        m_textAlphaKey(3, 16) = "Ñ"
        m_textAlphaKey(3, 17) = "Ò"
        m_textAlphaKey(3, 18) = "Ó"
        m_textAlphaKey(3, 19) = "Ô"
        m_textAlphaKey(3, 20) = "Õ"
        m_textAlphaKey(3, 21) = "Ö"
        m_textAlphaKey(3, 22) = "Ù"
        m_textAlphaKey(3, 23) = "Ú"
        m_textAlphaKey(3, 24) = "Û"
        m_textAlphaKey(3, 25) = "Ü"
        m_textAlphaKey(3, 26) = "Ý"

        ' Layers 4 and 5 share digits on the top row; layer 4 adds arithmetic signs and common
        ' punctuation, and layer 5 adds brackets and other symbols.
        m_textAlphaKey(4, 0) = "1"
        m_textAlphaKey(4, 1) = "2"
        m_textAlphaKey(4, 2) = "3"
        m_textAlphaKey(4, 3) = "4"
        m_textAlphaKey(4, 4) = "5"
        m_textAlphaKey(4, 5) = "6"
        m_textAlphaKey(4, 6) = "7"
        m_textAlphaKey(4, 7) = "8"
        m_textAlphaKey(4, 8) = "9"
        m_textAlphaKey(4, 9) = "0"
        m_textAlphaKey(4, 10) = "+"
        m_textAlphaKey(4, 11) = "-"
        m_textAlphaKey(4, 12) = "*"
        m_textAlphaKey(4, 13) = "/"
        m_textAlphaKey(4, 14) = "\"
        m_textAlphaKey(4, 15) = "="
        m_textAlphaKey(4, 16) = "%"
        m_textAlphaKey(4, 17) = "&"
        m_textAlphaKey(4, 18) = "@"
        m_textAlphaKey(4, 19) = "$"
        m_textAlphaKey(4, 20) = ":"
        m_textAlphaKey(4, 21) = ";"
        m_textAlphaKey(4, 22) = """"
        m_textAlphaKey(4, 23) = "'"
        m_textAlphaKey(4, 24) = ","
        m_textAlphaKey(4, 25) = "!"
        m_textAlphaKey(4, 26) = "?"

        m_textAlphaKey(5, 0) = "1"
        m_textAlphaKey(5, 1) = "2"
        m_textAlphaKey(5, 2) = "3"
        m_textAlphaKey(5, 3) = "4"
        m_textAlphaKey(5, 4) = "5"
        m_textAlphaKey(5, 5) = "6"
        m_textAlphaKey(5, 6) = "7"
        m_textAlphaKey(5, 7) = "8"
        m_textAlphaKey(5, 8) = "9"
        m_textAlphaKey(5, 9) = "0"
        m_textAlphaKey(5, 10) = "~"
        m_textAlphaKey(5, 11) = "_"
        m_textAlphaKey(5, 12) = "^"
        m_textAlphaKey(5, 13) = "|"
        m_textAlphaKey(5, 14) = "#"
        m_textAlphaKey(5, 15) = "("
        m_textAlphaKey(5, 16) = ")"
        m_textAlphaKey(5, 17) = "&"
        m_textAlphaKey(5, 18) = "@"
        m_textAlphaKey(5, 19) = "<"
        m_textAlphaKey(5, 20) = ">"
        m_textAlphaKey(5, 21) = "{"
        m_textAlphaKey(5, 22) = "}"
        m_textAlphaKey(5, 23) = "["
        m_textAlphaKey(5, 24) = "]"
        m_textAlphaKey(5, 25) = "!"
        m_textAlphaKey(5, 26) = "?"
    End Sub

#End Region

#Region " Buffer Draw "

    ''' <summary>
    ''' Rebuilds only when the size really changed, in this order: keyboard rectangle and aspect
    ''' ratio, fonts, rectangles, then bitmaps. The numeric bitmap draws its labels with the new
    ''' fonts, and every bitmap draws into the new rectangles, so this order matters.
    ''' </summary>
    Protected Overrides Sub OnResize(ByVal e As System.EventArgs)
        If Not Width.Equals(m_PrevWidth) Or Not Height.Equals(m_PrevHeight) Then
            m_PrevWidth = Width
            m_PrevHeight = Height
            m_rectKeyboard = New Rectangle(0, 0, Width, Height)
            ' A zero height would divide by zero, so the ratio falls back to 1.0 and the smallest
            ' image sets are used. For example, 240x106 gives about 2.26, 640x212 about 3.02 and
            ' 800x160 exactly 5.
            m_AspectRatio = If(m_rectKeyboard.Height > 0, m_rectKeyboard.Width / m_rectKeyboard.Height, 1.0)
            ' Old fonts are disposed before they are replaced, so repeated resizes do not keep the
            ' earlier ones alive.
            If Not m_fontAlpha Is Nothing Then m_fontAlpha.Dispose()
            If Not m_fontAlphaMode Is Nothing Then m_fontAlphaMode.Dispose()
            If Not m_fontNumeric Is Nothing Then m_fontNumeric.Dispose()
            If Not m_fontNumericSymbol Is Nothing Then m_fontNumericSymbol.Dispose()
            If Not m_fontDatePrimary Is Nothing Then m_fontDatePrimary.Dispose()
            If Not m_fontDateSecondary Is Nothing Then m_fontDateSecondary.Dispose()
            m_fontAlpha = New Font(FontFamily.GenericSansSerif, 10, FontStyle.Regular)
            m_fontAlphaMode = New Font(FontFamily.GenericSansSerif, 10, FontStyle.Bold)
            m_fontNumeric = New Font(FontFamily.GenericSansSerif, 12, FontStyle.Bold)
            m_fontNumericSymbol = New Font(FontFamily.GenericSansSerif, 14, FontStyle.Bold)
            m_fontDatePrimary = New Font(FontFamily.GenericSansSerif, 10, FontStyle.Bold)
            m_fontDateSecondary = New Font(FontFamily.GenericSansSerif, 8, FontStyle.Italic)

            InitializeRectangles()

            InitializeBuffers()
        End If

        MyBase.OnResize(e)
    End Sub

    ''' <summary>
    ''' Recreates the shared brush, the highlight pen and the back buffer, then the four layout
    ''' bitmaps. The brush must exist before InitializeNumericBuffer draws labels with it.
    ''' </summary>
    Private Sub InitializeBuffers()
        If Not m_brushKeyFore Is Nothing Then
            m_brushKeyFore.Dispose()
            m_brushKeyFore = Nothing
        End If
        m_brushKeyFore = New SolidBrush(Color.White)
        If Not m_penHilight Is Nothing Then
            m_penHilight.Dispose()
            m_penHilight = Nothing
        End If
        m_penHilight = New Pen(Color.FromArgb(255, 220, 0)) ' Yellow
        m_penHilight.Width = 8

        If Not m_bmpBuffer Is Nothing Then
            m_bmpBuffer.Dispose()
            m_bmpBuffer = Nothing
        End If
        m_bmpBuffer = New Bitmap(m_rectKeyboard.Width, m_rectKeyboard.Height)

        InitializeAlphaBuffer()
        InitializeNumericBuffer()
        InitializeDateBuffer()
        InitializeSignatureBuffer()

    End Sub

    ''' <summary>
    ''' Pre-renders only the alpha layout's key images. The character labels depend on the active
    ''' layer and are drawn on each paint by DrawBuffer, so one bitmap serves all six layers.
    ''' </summary>
    Private Sub InitializeAlphaBuffer()
        If Not m_bmpAlpha Is Nothing Then
            m_bmpAlpha.Dispose()
            m_bmpAlpha = Nothing
        End If
        m_bmpAlpha = New Bitmap(m_rectKeyboard.Width, m_rectKeyboard.Height)


        Dim bmpAlphaKey As Bitmap
        Dim bmpAlphaKey2 As Bitmap
        Dim bmpAlphaBack As Bitmap
        Dim bmpAlphaLeft As Bitmap
        Dim bmpAlphaRight As Bitmap
        Dim bmpAlphaCaps As Bitmap
        Dim bmpAlphaClose As Bitmap
        Dim bmpAlphaEnter As Bitmap

        ' The image set is chosen by aspect ratio: above 4 the short, wide keys, above 3 the
        ' medium set, and otherwise the square set. Each image is stretched into its key
        ' rectangle, so a size mismatch only distorts a key and never moves it.
        If m_AspectRatio > 4 Then
            bmpAlphaKey = New Bitmap(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Norlanor.Forms.Resources.btn_alpha_key_80_32.png"))
            bmpAlphaKey2 = New Bitmap(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Norlanor.Forms.Resources.btn_alpha_key_160_32.png"))
            bmpAlphaBack = New Bitmap(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Norlanor.Forms.Resources.btn_alpha_back_80_32.png"))
            bmpAlphaLeft = New Bitmap(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Norlanor.Forms.Resources.btn_alpha_left_80_32.png"))
            bmpAlphaRight = New Bitmap(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Norlanor.Forms.Resources.btn_alpha_right_80_32.png"))
            bmpAlphaCaps = New Bitmap(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Norlanor.Forms.Resources.btn_alpha_caps_80_32.png"))
            bmpAlphaClose = New Bitmap(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Norlanor.Forms.Resources.btn_alpha_close_80_32.png"))
            bmpAlphaEnter = New Bitmap(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Norlanor.Forms.Resources.btn_alpha_enter_80_32.png"))
        ElseIf m_AspectRatio > 3 Then
            bmpAlphaKey = New Bitmap(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Norlanor.Forms.Resources.btn_alpha_key_64_48.png"))
            bmpAlphaKey2 = New Bitmap(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Norlanor.Forms.Resources.btn_alpha_key_128_48.png"))
            bmpAlphaBack = New Bitmap(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Norlanor.Forms.Resources.btn_alpha_back_64_48.png"))
            bmpAlphaLeft = New Bitmap(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Norlanor.Forms.Resources.btn_alpha_left_64_48.png"))
            bmpAlphaRight = New Bitmap(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Norlanor.Forms.Resources.btn_alpha_right_64_48.png"))
            bmpAlphaCaps = New Bitmap(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Norlanor.Forms.Resources.btn_alpha_caps_64_48.png"))
            bmpAlphaClose = New Bitmap(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Norlanor.Forms.Resources.btn_alpha_close_64_48.png"))
            bmpAlphaEnter = New Bitmap(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Norlanor.Forms.Resources.btn_alpha_enter_64_48.png"))
        Else
            bmpAlphaKey = New Bitmap(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Norlanor.Forms.Resources.btn_alpha_key_48_48.png"))
            bmpAlphaKey2 = New Bitmap(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Norlanor.Forms.Resources.btn_alpha_key_96_48.png"))
            bmpAlphaBack = New Bitmap(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Norlanor.Forms.Resources.btn_alpha_back_48_48.png"))
            bmpAlphaLeft = New Bitmap(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Norlanor.Forms.Resources.btn_alpha_left_48_48.png"))
            bmpAlphaRight = New Bitmap(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Norlanor.Forms.Resources.btn_alpha_right_48_48.png"))
            bmpAlphaCaps = New Bitmap(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Norlanor.Forms.Resources.btn_alpha_caps_48_48.png"))
            bmpAlphaClose = New Bitmap(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Norlanor.Forms.Resources.btn_alpha_close_48_48.png"))
            bmpAlphaEnter = New Bitmap(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Norlanor.Forms.Resources.btn_alpha_enter_48_48.png"))
        End If

        Using gx As Graphics = Graphics.FromImage(m_bmpAlpha)
            ' The background takes the top-left pixel of the key image, so the gaps between keys
            ' match the image's own background.
            gx.Clear(bmpAlphaKey.GetPixel(0, 0))

            Dim i As Integer
            For i = 0 To 27
                ' Keys 0-27 get the plain key image; their labels come later from DrawBuffer.
                gx.DrawImage(bmpAlphaKey, m_rectAlphaKeys(i), 0, 0, bmpAlphaKey.Width, _
                    bmpAlphaKey.Height, GraphicsUnit.Pixel, m_ia)
            Next i

            gx.DrawImage(bmpAlphaBack, m_rectAlphaKeys(28), 0, 0, bmpAlphaBack.Width, _
                bmpAlphaBack.Height, GraphicsUnit.Pixel, m_ia)

            gx.DrawImage(bmpAlphaEnter, m_rectAlphaKeys(29), 0, 0, bmpAlphaEnter.Width, _
                bmpAlphaEnter.Height, GraphicsUnit.Pixel, m_ia)

            gx.DrawImage(bmpAlphaCaps, m_rectAlphaKeys(30), 0, 0, bmpAlphaCaps.Width, _
                bmpAlphaCaps.Height, GraphicsUnit.Pixel, m_ia)

            ' Keys 31-33 (accented, space and symbol) share the double-width image.
            gx.DrawImage(bmpAlphaKey2, m_rectAlphaKeys(31), 0, 0, bmpAlphaKey2.Width, _
                bmpAlphaKey2.Height, GraphicsUnit.Pixel, m_ia)

            gx.DrawImage(bmpAlphaKey2, m_rectAlphaKeys(32), 0, 0, bmpAlphaKey2.Width, _
                bmpAlphaKey2.Height, GraphicsUnit.Pixel, m_ia)

            gx.DrawImage(bmpAlphaKey2, m_rectAlphaKeys(33), 0, 0, bmpAlphaKey2.Width, _
                bmpAlphaKey2.Height, GraphicsUnit.Pixel, m_ia)

            gx.DrawImage(bmpAlphaLeft, m_rectAlphaKeys(34), 0, 0, bmpAlphaLeft.Width, _
                bmpAlphaLeft.Height, GraphicsUnit.Pixel, m_ia)

            gx.DrawImage(bmpAlphaRight, m_rectAlphaKeys(35), 0, 0, bmpAlphaRight.Width, _
                bmpAlphaRight.Height, GraphicsUnit.Pixel, m_ia)

            gx.DrawImage(bmpAlphaClose, m_rectAlphaKeys(36), 0, 0, bmpAlphaClose.Width, _
                bmpAlphaClose.Height, GraphicsUnit.Pixel, m_ia)

        End Using

        'clean up resources
        bmpAlphaKey.Dispose()
        ' The decoded images are temporary; only the composed bitmap is kept.
        bmpAlphaKey2.Dispose()
        bmpAlphaBack.Dispose()
        bmpAlphaLeft.Dispose()
        bmpAlphaRight.Dispose()
        bmpAlphaCaps.Dispose()
        bmpAlphaEnter.Dispose()
        bmpAlphaClose.Dispose()

    End Sub

    ''' <summary>
    ''' Numeric labels never change, unlike the alpha ones, so their text is drawn into the cached
    ''' bitmap here and DrawBuffer only adds the highlight.
    ''' </summary>
    Private Sub InitializeNumericBuffer()
        If Not m_bmpNumeric Is Nothing Then
            m_bmpNumeric.Dispose()
            m_bmpNumeric = Nothing
        End If
        m_bmpNumeric = New Bitmap(m_rectKeyboard.Width, m_rectKeyboard.Height)

        Dim bmpNumKey As Bitmap
        Dim bmpNumBack As Bitmap
        Dim bmpNumClose As Bitmap
        Dim bmpNumLeft As Bitmap
        Dim bmpNumRight As Bitmap
        Dim bmpNumEnter As Bitmap

        If m_AspectRatio > 4 Then
            bmpNumKey = New Bitmap(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Norlanor.Forms.Resources.btn_num_key_133_43.png"))
            bmpNumBack = New Bitmap(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Norlanor.Forms.Resources.btn_num_back_133_43.png"))
            bmpNumClose = New Bitmap(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Norlanor.Forms.Resources.btn_num_close_133_43.png"))
            bmpNumLeft = New Bitmap(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Norlanor.Forms.Resources.btn_num_left_133_43.png"))
            bmpNumRight = New Bitmap(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Norlanor.Forms.Resources.btn_num_right_133_43.png"))
            bmpNumEnter = New Bitmap(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Norlanor.Forms.Resources.btn_num_enter_133_43.png"))
        ElseIf m_AspectRatio > 3 Then
            bmpNumKey = New Bitmap(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Norlanor.Forms.Resources.btn_num_key_106_70.png"))
            bmpNumBack = New Bitmap(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Norlanor.Forms.Resources.btn_num_back_106_70.png"))
            bmpNumClose = New Bitmap(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Norlanor.Forms.Resources.btn_num_close_106_70.png"))
            bmpNumLeft = New Bitmap(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Norlanor.Forms.Resources.btn_num_left_106_70.png"))
            bmpNumRight = New Bitmap(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Norlanor.Forms.Resources.btn_num_right_106_70.png"))
            bmpNumEnter = New Bitmap(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Norlanor.Forms.Resources.btn_num_enter_106_70.png"))
        Else
            bmpNumKey = New Bitmap(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Norlanor.Forms.Resources.btn_num_key_80_70.png"))
            bmpNumBack = New Bitmap(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Norlanor.Forms.Resources.btn_num_back_80_70.png"))
            bmpNumClose = New Bitmap(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Norlanor.Forms.Resources.btn_num_close_80_70.png"))
            bmpNumLeft = New Bitmap(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Norlanor.Forms.Resources.btn_num_left_80_70.png"))
            bmpNumRight = New Bitmap(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Norlanor.Forms.Resources.btn_num_right_80_70.png"))
            bmpNumEnter = New Bitmap(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Norlanor.Forms.Resources.btn_num_enter_80_70.png"))
        End If

        Using gx As Graphics = Graphics.FromImage(m_bmpNumeric)
            gx.Clear(bmpNumKey.GetPixel(0, 0))

            Dim i As Integer
            For i = 0 To 16
                Select Case i
                    Case 10, 11
                        gx.DrawImage(bmpNumKey, m_rectNumericKeys(i), 0, 0, bmpNumKey.Width, bmpNumKey.Height, GraphicsUnit.Pixel, m_ia)
                        ' The point and minus use the larger symbol font.
                        NorlanorDraw.DrawStringAligned(m_textNumericKey(i), m_fontNumericSymbol, m_brushKeyFore, Alignment.MidCenter, m_rectNumericKeys(i), gx)
                    Case 12
                        gx.DrawImage(bmpNumLeft, m_rectNumericKeys(i), 0, 0, bmpNumLeft.Width, bmpNumLeft.Height, GraphicsUnit.Pixel, m_ia)
                    Case 13
                        gx.DrawImage(bmpNumBack, m_rectNumericKeys(i), 0, 0, bmpNumBack.Width, bmpNumBack.Height, GraphicsUnit.Pixel, m_ia)
                    Case 14
                        gx.DrawImage(bmpNumRight, m_rectNumericKeys(i), 0, 0, bmpNumRight.Width, bmpNumRight.Height, GraphicsUnit.Pixel, m_ia)
                    Case 15
                        gx.DrawImage(bmpNumEnter, m_rectNumericKeys(i), 0, 0, bmpNumEnter.Width, bmpNumEnter.Height, GraphicsUnit.Pixel, m_ia)
                    Case 16
                        gx.DrawImage(bmpNumClose, m_rectNumericKeys(i), 0, 0, bmpNumClose.Width, bmpNumClose.Height, GraphicsUnit.Pixel, m_ia)
                    Case Else
                        gx.DrawImage(bmpNumKey, m_rectNumericKeys(i), 0, 0, bmpNumKey.Width, bmpNumKey.Height, GraphicsUnit.Pixel, m_ia)
                        NorlanorDraw.DrawStringAligned(m_textNumericKey(i), m_fontNumeric, m_brushKeyFore, Alignment.MidCenter, m_rectNumericKeys(i), gx)
                End Select

            Next i

        End Using

        'clean up resources
        bmpNumKey.Dispose()
        bmpNumBack.Dispose()
        bmpNumClose.Dispose()
        bmpNumLeft.Dispose()
        bmpNumRight.Dispose()
        bmpNumEnter.Dispose()

    End Sub

    ''' <summary>
    ''' Pre-renders only the key images, since the values and weekday change with SelectedDate and
    ''' DrawBuffer draws them on each paint. Only two image sets exist here, split at a ratio of 4.
    ''' </summary>
    Private Sub InitializeDateBuffer()
        If Not m_bmpDate Is Nothing Then
            m_bmpDate.Dispose()
            m_bmpDate = Nothing
        End If
        m_bmpDate = New Bitmap(m_rectKeyboard.Width, m_rectKeyboard.Height)

        Dim bmpDatePlus As Bitmap
        Dim bmpDateMinus As Bitmap
        Dim bmpDateDelete As Bitmap
        Dim bmpDateToday As Bitmap
        Dim bmpDateClose As Bitmap

        If m_AspectRatio > 4 Then
            bmpDatePlus = New Bitmap(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Norlanor.Forms.Resources.btn_datetime_plus_96_32.png"))
            bmpDateMinus = New Bitmap(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Norlanor.Forms.Resources.btn_datetime_minus_96_32.png"))
            bmpDateDelete = New Bitmap(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Norlanor.Forms.Resources.btn_datetime_back_96_32.png"))
            bmpDateToday = New Bitmap(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Norlanor.Forms.Resources.btn_datetime_today_96_32.png"))
            bmpDateClose = New Bitmap(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Norlanor.Forms.Resources.btn_datetime_close_96_32.png"))
        Else
            bmpDatePlus = New Bitmap(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Norlanor.Forms.Resources.btn_datetime_plus_64_64.png"))
            bmpDateMinus = New Bitmap(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Norlanor.Forms.Resources.btn_datetime_minus_64_64.png"))
            bmpDateDelete = New Bitmap(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Norlanor.Forms.Resources.btn_datetime_back_64_64.png"))
            bmpDateToday = New Bitmap(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Norlanor.Forms.Resources.btn_datetime_today_64_64.png"))
            bmpDateClose = New Bitmap(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Norlanor.Forms.Resources.btn_datetime_close_64_64.png"))
        End If

        Using gx As Graphics = Graphics.FromImage(m_bmpDate)
            gx.Clear(bmpDatePlus.GetPixel(0, 0))

            Dim i As Integer
            For i = 0 To 14
                Select Case i
                    Case 0, 2, 4, 6, 8, 10 'Plus
                        gx.DrawImage(bmpDatePlus, m_rectDateKeys(i), 0, 0, bmpDatePlus.Width, bmpDatePlus.Height, GraphicsUnit.Pixel, m_ia)
                    Case 1, 3, 5, 7, 9, 11 'Minus 
                        gx.DrawImage(bmpDateMinus, m_rectDateKeys(i), 0, 0, bmpDateMinus.Width, bmpDateMinus.Height, GraphicsUnit.Pixel, m_ia)
                    Case 12 'Delete
                        gx.DrawImage(bmpDateDelete, m_rectDateKeys(i), 0, 0, bmpDateDelete.Width, bmpDateDelete.Height, GraphicsUnit.Pixel, m_ia)
                    Case 13 'Today
                        gx.DrawImage(bmpDateToday, m_rectDateKeys(i), 0, 0, bmpDateToday.Width, bmpDateToday.Height, GraphicsUnit.Pixel, m_ia)
                    Case 14 'Close
                        gx.DrawImage(bmpDateClose, m_rectDateKeys(i), 0, 0, bmpDateClose.Width, bmpDateClose.Height, GraphicsUnit.Pixel, m_ia)
                End Select
            Next i

        End Using


        'clean up resources
        bmpDatePlus.Dispose()
        bmpDateMinus.Dispose()
        bmpDateDelete.Dispose()
        bmpDateToday.Dispose()
        bmpDateClose.Dispose()

    End Sub

    ''' <summary>
    ''' Disposes the old Graphics before the bitmap it draws on, then opens a new long-lived
    ''' Graphics on the new bitmap for DrawSignature and live strokes. The numeric key images are
    ''' reused for clear, enter and close.
    ''' </summary>
    Private Sub InitializeSignatureBuffer()
        If Not m_sig_gxBuffer Is Nothing Then
            m_sig_gxBuffer.Dispose()
        End If
        If Not m_bmpSig Is Nothing Then
            m_bmpSig.Dispose()
            m_bmpSig = Nothing
        End If
        If Not m_penSig Is Nothing Then
            m_penSig.Dispose()
        End If
        ' The pen width is scaled by NorlanorDraw.ScaleCoordinate. Its colour is also what
        ' DrawSignature passes to SignatureUtil, so live strokes and stored signatures share a
        ' colour.
        m_penSig = New Pen(Color.White, NorlanorDraw.ScaleCoordinate(3))

        m_bmpSig = New Bitmap(m_rectKeyboard.Width, m_rectKeyboard.Height)
        m_sig_gxBuffer = Graphics.FromImage(m_bmpSig)
        Dim bmpSigBack As Bitmap
        Dim bmpSigClose As Bitmap
        Dim bmpSigEnter As Bitmap

        If m_AspectRatio > 4 Then
            bmpSigBack = New Bitmap(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Norlanor.Forms.Resources.btn_num_back_133_43.png"))
            bmpSigClose = New Bitmap(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Norlanor.Forms.Resources.btn_num_close_133_43.png"))
            bmpSigEnter = New Bitmap(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Norlanor.Forms.Resources.btn_num_enter_133_43.png"))
        ElseIf m_AspectRatio > 3 Then
            bmpSigBack = New Bitmap(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Norlanor.Forms.Resources.btn_num_back_106_70.png"))
            bmpSigClose = New Bitmap(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Norlanor.Forms.Resources.btn_num_close_106_70.png"))
            bmpSigEnter = New Bitmap(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Norlanor.Forms.Resources.btn_num_enter_106_70.png"))
        Else
            bmpSigBack = New Bitmap(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Norlanor.Forms.Resources.btn_num_back_80_70.png"))
            bmpSigClose = New Bitmap(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Norlanor.Forms.Resources.btn_num_close_80_70.png"))
            bmpSigEnter = New Bitmap(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Norlanor.Forms.Resources.btn_num_enter_80_70.png"))
        End If

        Using gx As Graphics = Graphics.FromImage(m_bmpSig)
            ' The keys are drawn only once; DrawSignature repaints only m_rectSignature, so they
            ' survive pad redraws.
            gx.Clear(bmpSigBack.GetPixel(0, 0))
            gx.DrawImage(bmpSigBack, m_rectSigKeys(0), 0, 0, bmpSigBack.Width, bmpSigBack.Height, GraphicsUnit.Pixel, m_ia)
            gx.DrawImage(bmpSigEnter, m_rectSigKeys(1), 0, 0, bmpSigEnter.Width, bmpSigEnter.Height, GraphicsUnit.Pixel, m_ia)
            gx.DrawImage(bmpSigClose, m_rectSigKeys(2), 0, 0, bmpSigClose.Width, bmpSigClose.Height, GraphicsUnit.Pixel, m_ia)
        End Using

        bmpSigBack.Dispose()
        bmpSigEnter.Dispose()
        bmpSigClose.Dispose()
    End Sub

    ''' <summary>
    ''' Composes one frame by copying the current layout's cached bitmap into m_bmpBuffer and
    ''' overlaying what changes: alpha labels for the active layer, date and time values, blanked
    ''' keys for partial date types, and the highlight. The highlight indexes the current mode's
    ''' rectangle array with m_selectedKeyIndex, which FindKeyIndexByPoint produced for that mode.
    ''' </summary>
    Private Sub DrawBuffer(ByVal SelectedIndex As Integer)
        Using gx As Graphics = Graphics.FromImage(m_bmpBuffer)

            Select Case m_CurrentMode
                Case SIPMode.Alpha, SIPMode.AlphaCaps, SIPMode.AlphaExtended, SIPMode.AlphaExtendedCaps, SIPMode.AlphaSymbol, SIPMode.AlphaSymbolCaps
                    gx.DrawImage(m_bmpAlpha, 0, 0)

                    For i As Integer = 0 To 27
                        ' m_CurrentMode, with its value 0 to 5, selects the label row. Keys 28-30
                        ' and 34-36 carry images instead of text, and key 32 has no label.
                        NorlanorDraw.DrawStringAligned(m_textAlphaKey(m_CurrentMode, i), m_fontAlpha, m_brushKeyFore, Alignment.MidCenter, m_rectAlphaKeys(i), gx)
                    Next i

                    NorlanorDraw.DrawStringAligned(m_textAlphaKey(m_CurrentMode, 31), m_fontAlphaMode, m_brushKeyFore, Alignment.MidCenter, m_rectAlphaKeys(31), gx)
                    NorlanorDraw.DrawStringAligned(m_textAlphaKey(m_CurrentMode, 33), m_fontAlphaMode, m_brushKeyFore, Alignment.MidCenter, m_rectAlphaKeys(33), gx)

                    If m_selectedKeyIndex >= 0 Then
                        ' The clip keeps the wide pen inside the key, so the highlight does not
                        ' spill onto neighbouring keys.
                        gx.Clip = New Region(m_rectAlphaKeys(m_selectedKeyIndex))
                        gx.DrawRectangle(m_penHilight, m_rectAlphaKeys(m_selectedKeyIndex))
                        gx.ResetClip()
                    End If

                    ' The caps key stays outlined while any caps layer is active, in addition to
                    ' the pressed-key highlight.
                    If m_CurrentMode = SIPMode.AlphaCaps OrElse m_CurrentMode = SIPMode.AlphaExtendedCaps OrElse m_CurrentMode = SIPMode.AlphaSymbolCaps Then
                        gx.Clip = New Region(m_rectAlphaKeys(30))
                        gx.DrawRectangle(m_penHilight, m_rectAlphaKeys(30))
                        gx.ResetClip()
                    End If

                Case SIPMode.Numeric
                    gx.DrawImage(m_bmpNumeric, 0, 0)
                    If m_selectedKeyIndex >= 0 Then
                        gx.Clip = New Region(m_rectNumericKeys(m_selectedKeyIndex))
                        gx.DrawRectangle(m_penHilight, m_rectNumericKeys(m_selectedKeyIndex))
                        gx.ResetClip()
                    End If

                Case SIPMode.DateTime
                    gx.DrawImage(m_bmpDate, 0, 0)
                    If m_selectedKeyIndex >= 0 Then
                        gx.Clip = New Region(m_rectDateKeys(m_selectedKeyIndex))
                        gx.DrawRectangle(m_penHilight, m_rectDateKeys(m_selectedKeyIndex))
                        gx.ResetClip()
                    End If

                    ' ShowTime skips the weekday and date values, and ShowDate skips the whole
                    ' time block below.
                    If m_SIPType <> SipType.ShowTime Then
                        NorlanorDraw.DrawStringAligned(m_selectedDate.ToString("dddd", CultureManager.CurrentCultureInfo), m_fontDatePrimary, m_brushKeyFore, Alignment.TopLeft, m_rectDayLabel, gx)
                        NorlanorDraw.DrawStringAligned(m_selectedDate.ToString("dd", CultureManager.CurrentCultureInfo), m_fontDatePrimary, m_brushKeyFore, Alignment.BottomCenter, m_rectDateValues(0), gx)
                        NorlanorDraw.DrawStringAligned(m_selectedDate.ToString("MMM", CultureManager.CurrentCultureInfo), m_fontDatePrimary, m_brushKeyFore, Alignment.BottomCenter, m_rectDateValues(1), gx)
                        NorlanorDraw.DrawStringAligned(m_selectedDate.ToString("yyyy", CultureManager.CurrentCultureInfo), m_fontDatePrimary, m_brushKeyFore, Alignment.BottomCenter, m_rectDateValues(2), gx)
                    End If

                    If m_SIPType <> SipType.ShowDate Then
                        Dim strHour, strMinute As String

                        ' A long time pattern without t means the culture uses no AM/PM. The hour
                        ' then prints with two digits, so 7 shows as 07, and the AM/PM keys are
                        ' painted over with the background; FindKeyIndexByPoint rejects them too.
                        If CultureManager.CurrentCultureInfo.DateTimeFormat.LongTimePattern.IndexOf("t") < 0 Then
                            strHour = Format(m_selectedDate.Hour, "0#")
                            strMinute = m_selectedDate.ToString("mm", CultureManager.CurrentCultureInfo)

                            Using fill As New SolidBrush(m_bmpDate.GetPixel(0, 0))
                                gx.FillRectangle(fill, m_rectDateKeys(10))
                                gx.FillRectangle(fill, m_rectDateKeys(11))
                            End Using
                        Else
                            'need to use 12-hour format --
                            'using String.Format for time prints invalid times for some cultures
                            Dim time As String = m_selectedDate.ToString("hh tt", CultureManager.CurrentCultureInfo)
                            ' The format hh tt yields, for example, 07 PM at 19:05; the first two
                            ' characters are the hour, and the upper-cased text after the space is
                            ' the designator.
                            strHour = time.Substring(0, 2)
                            Dim strMeridiem As String = time.Substring(time.IndexOf(" ") + 1).ToUpper
                            strMinute = m_selectedDate.ToString("mm", CultureManager.CurrentCultureInfo)
                            NorlanorDraw.DrawStringAligned(strMeridiem, m_fontDatePrimary, m_brushKeyFore, Alignment.BottomCenter, m_rectDateValues(5), gx)
                        End If

                        NorlanorDraw.DrawStringAligned(strHour, m_fontDatePrimary, m_brushKeyFore, Alignment.BottomCenter, m_rectDateValues(3), gx)
                        ' The separator comes from the culture, so each culture shows its own
                        ' separator between hour and minute.
                        NorlanorDraw.DrawStringAligned(CultureManager.CurrentCultureInfo.DateTimeFormat.TimeSeparator, m_fontDatePrimary, m_brushKeyFore, Alignment.BottomCenter, m_rectTimeSeperator, gx)
                        NorlanorDraw.DrawStringAligned(strMinute, m_fontDatePrimary, m_brushKeyFore, Alignment.BottomCenter, m_rectDateValues(4), gx)
                    End If

                    If m_SIPType = SipType.ShowDate Then
                        'Invalidate time keys and PM/AM Key
                        Using fill As New SolidBrush(m_bmpDate.GetPixel(0, 0))
                            ' Date-only mode hides every time key from 6 to 11, the same range
                            ' FindKeyIndexByPoint rejects.
                            gx.FillRectangle(fill, m_rectDateKeys(6))
                            gx.FillRectangle(fill, m_rectDateKeys(7))
                            gx.FillRectangle(fill, m_rectDateKeys(8))
                            gx.FillRectangle(fill, m_rectDateKeys(9))
                            gx.FillRectangle(fill, m_rectDateKeys(10))
                            gx.FillRectangle(fill, m_rectDateKeys(11))
                        End Using
                    End If

                    If m_SIPType = SipType.ShowTime Then
                        'Invalidate + buttons
                        'Invalidate - buttons
                        Using fill As New SolidBrush(m_bmpDate.GetPixel(0, 0))
                            ' Time-only mode hides the date plus and minus keys 0 to 5; the date
                            ' values were already skipped above.
                            gx.FillRectangle(fill, m_rectDateKeys(0))
                            gx.FillRectangle(fill, m_rectDateKeys(1))
                            gx.FillRectangle(fill, m_rectDateKeys(2))
                            gx.FillRectangle(fill, m_rectDateKeys(3))
                            gx.FillRectangle(fill, m_rectDateKeys(4))
                            gx.FillRectangle(fill, m_rectDateKeys(5))
                        End Using
                    End If

                Case SIPMode.Signature
                    ' The pad is re-rendered from m_signatureData only when marked dirty;
                    ' otherwise the strokes OnMouseMove drew live stay in place.
                    If m_sig_isBufferDirty Then DrawSignature()

                    gx.DrawImage(m_bmpSig, 0, 0)
                    ' Read-only pads cover clear and enter, leaving only close visible, which
                    ' matches the keys FindKeyIndexByPoint accepts.
                    If m_SIPType = SipType.ShowSignatureReadOnly Then
                        Dim bkgFill As New SolidBrush(m_bmpSig.GetPixel(0, 0))
                        gx.FillRectangle(bkgFill, m_rectSigKeys(0))
                        gx.FillRectangle(bkgFill, m_rectSigKeys(1))
                        bkgFill.Dispose()
                    End If

                    ' Signature indices run only from 0 to 2, so any other value draws no
                    ' highlight.
                    If m_selectedKeyIndex >= 0 And m_selectedKeyIndex <= 2 Then
                        gx.Clip = New Region(m_rectSigKeys(m_selectedKeyIndex))
                        gx.DrawRectangle(m_penHilight, m_rectSigKeys(m_selectedKeyIndex))
                        gx.ResetClip()
                    End If

            End Select
        End Using

    End Sub

    ''' <summary>
    ''' Blanks the pad to a black rounded rectangle on m_bmpSig. It then renders the stored
    ''' signature through SignatureUtil or, when there is none and no stroke yet, the Sign Here
    ''' prompt; data of five characters or fewer counts as none. It clears the dirty flag, so
    ''' DrawBuffer stops re-rendering until SignatureData changes.
    ''' </summary>
    Private Sub DrawSignature()
        Dim fill As New SolidBrush(Color.Black)
        NorlanorDraw.FillRoundedRectangle(m_sig_gxBuffer, fill, m_rectSignature, NorlanorDraw.ScaleCoordinate(5))
        If String.IsNullOrEmpty(m_signatureData) OrElse m_signatureData.Length <= 5 Then
            ' With points captured but no stored data, only the black pad is drawn. OnMouseDown
            ' calls this on the first point to wipe the prompt before strokes go on top.
            If m_sig_currentMove < 1 Then
                fill.Color = Color.FromArgb(160, 160, 160)
                ' The prompt is drawn twice to form a shadow: light grey shifted 2 pixels right
                ' and down, then dark grey at the true position.
                NorlanorDraw.DrawStringAligned("Sign Here", m_fontNumeric, fill, Alignment.MidCenter, New Rectangle(m_rectSignature.X + 2, m_rectSignature.Y + 2, m_rectSignature.Width, m_rectSignature.Height), m_sig_gxBuffer)
                fill.Color = Color.FromArgb(64, 64, 64)
                NorlanorDraw.DrawStringAligned("Sign Here", m_fontNumeric, fill, Alignment.MidCenter, m_rectSignature, m_sig_gxBuffer)
            End If
        Else
            SignatureUtil.Render(m_sig_gxBuffer, m_rectSignature.X, m_rectSignature.Y, 1, NorlanorCore.Instance.EnvironmentManager.ScreenScaleFactor, 3, m_penSig.Color, m_signatureData)
        End If

        fill.Dispose()

        m_sig_isBufferDirty = False
    End Sub

    ''' <summary>
    ''' Left empty because OnPaint covers the whole client area from the buffer, and erasing first
    ''' would only add flicker.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
        ' Do nothing
    End Sub

    ''' <summary>
    ''' Rebuilds the frame on every paint and copies it at the keyboard origin; before the first
    ''' resize there is no buffer and nothing is drawn.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        If Not m_bmpBuffer Is Nothing Then
            DrawBuffer(-1)
            e.Graphics.DrawImage(m_bmpBuffer, m_rectKeyboard.X, m_rectKeyboard.Y)
        End If

        ' Raise OnPaint event
        MyBase.OnPaint(e)
    End Sub

#End Region

#Region " Control Events "

    ''' <summary>
    ''' Keys act on release, so a press only records and highlights the key. Date plus and minus
    ''' keys 0-9 also arm the hold timer with the matching interval and step, so holding repeats
    ''' AdjustDate. A release over the same key adds one more step through OnKeyClicked. A press
    ''' that misses every key may start a signature stroke instead.
    ''' </summary>
    Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
        m_selectedKeyIndex = FindKeyIndexByPoint(e.X, e.Y)

        If m_selectedKeyIndex >= 0 Then
            ' Keys outside the date layout, and date keys 10-14, get only the highlight.
            If m_CurrentMode <> SIPMode.DateTime OrElse m_selectedKeyIndex >= 10 Then
                Invalidate()
                Return
            End If
            Select Case m_selectedKeyIndex
                Case 0 'Plus Day
                    m_mouseHoldInterval = DateInterval.Day
                    m_mouseHoldIncrement = 1
                Case 1 'Minus Day
                    m_mouseHoldInterval = DateInterval.Day
                    m_mouseHoldIncrement = -1
                Case 2 'Plus Month
                    m_mouseHoldInterval = DateInterval.Month
                    m_mouseHoldIncrement = 1
                Case 3 'Minus Month
                    m_mouseHoldInterval = DateInterval.Month
                    m_mouseHoldIncrement = -1
                Case 4 'Plus Year
                    m_mouseHoldInterval = DateInterval.Year
                    m_mouseHoldIncrement = 1
                Case 5 'Minus Year
                    m_mouseHoldInterval = DateInterval.Year
                    m_mouseHoldIncrement = -1
                Case 6 'Plus Hour
                    m_mouseHoldInterval = DateInterval.Hour
                    m_mouseHoldIncrement = 1
                Case 7 'Minus Hour
                    m_mouseHoldInterval = DateInterval.Hour
                    m_mouseHoldIncrement = -1
                Case 8 'Plus Minute
                    m_mouseHoldInterval = DateInterval.Minute
                    m_mouseHoldIncrement = 1
                Case 9 'Minus Minute
                    m_mouseHoldInterval = DateInterval.Minute
                    m_mouseHoldIncrement = -1
            End Select
            m_tmrMouseHold.Enabled = True
            Invalidate()
            Return
        End If

        ' Capture needs signature mode, capture on, room for another point and a press inside the
        ' pad. The point is stored relative to the pad and divided by the screen scale factor, in
        ' the same units as the pad size EncodeSigData writes. Each stroke's first point also has
        ' 600 added to its Y, which move points do not.
        If m_CurrentMode = SIPMode.Signature AndAlso m_sig_isCaptureOn AndAlso m_sig_currentMove < m_sig_maxPoints AndAlso m_rectSignature.Contains(e.X, e.Y) Then
            m_sig_IsMouseDown = True
            m_sig_oldX = e.X - m_rectSignature.X
            m_sig_oldY = e.Y - m_rectSignature.Y
            m_sig_ayX(m_sig_currentMove) = CInt(m_sig_oldX / NorlanorCore.Instance.EnvironmentManager.ScreenScaleFactor)
            m_sig_ayY(m_sig_currentMove) = CInt(m_sig_oldY / NorlanorCore.Instance.EnvironmentManager.ScreenScaleFactor) + 600
            m_sig_currentMove += 1
            ' The first point of a signature repaints the pad, so the prompt is removed before
            ' strokes are drawn.
            If m_sig_currentMove = 1 Then DrawSignature()
        End If
    End Sub

    ''' <summary>
    ''' Ends any hold repeat and resets its interval for the next press, and ends the stroke. The
    ''' key action runs only when the release lands on the key that was pressed, so releasing
    ''' elsewhere, or after OnMouseMove dropped the selection, does nothing. The selection is
    ''' cleared only afterwards, so OnKeyClicked still sees it.
    ''' </summary>
    Protected Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)
        m_tmrMouseHold.Enabled = False
        m_tmrMouseHold.Interval = 700

        m_sig_IsMouseDown = False

        Dim keyIndex As Integer = FindKeyIndexByPoint(e.X, e.Y)
        If Not (keyIndex < 0 OrElse keyIndex <> m_selectedKeyIndex) Then
            OnKeyClicked()
        End If

        m_selectedKeyIndex = -1
        Invalidate()

    End Sub

    ''' <summary>
    ''' Leaving the pressed key cancels it: the hold timer stops and the highlight goes, so a later
    ''' release does not fire it even if the pointer returns. While a stroke is in progress inside
    ''' the pad, each move draws a segment from the previous point straight into m_bmpSig and
    ''' records the new point.
    ''' </summary>
    Protected Overrides Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs)
        If FindKeyIndexByPoint(e.X, e.Y) <> m_selectedKeyIndex Then
            m_tmrMouseHold.Enabled = False
            m_tmrMouseHold.Interval = 700

            m_selectedKeyIndex = -1
            Invalidate()
        End If

        ' Moves outside the pad are skipped without ending the stroke, so re-entering joins the
        ' last inside point to the new one with a straight segment.
        If m_CurrentMode = SIPMode.Signature AndAlso m_sig_isCaptureOn AndAlso m_sig_IsMouseDown AndAlso m_sig_currentMove < m_sig_maxPoints AndAlso m_rectSignature.Contains(e.X, e.Y) Then
            If Not m_sig_gxBuffer Is Nothing Then
                ' Stored points are relative to the pad, so the pad origin is added back to draw
                ' in screen coordinates.
                m_sig_gxBuffer.DrawLine(m_penSig, m_sig_oldX + m_rectSignature.X, m_sig_oldY + m_rectSignature.Y, e.X, e.Y)
            Else
                m_sig_isBufferDirty = True
            End If
            m_sig_oldX = e.X - m_rectSignature.X
            m_sig_oldY = e.Y - m_rectSignature.Y
            m_sig_ayX(m_sig_currentMove) = CInt(m_sig_oldX / NorlanorCore.Instance.EnvironmentManager.ScreenScaleFactor)
            ' Move points are scaled like a stroke's first point, but without the 600 added to Y.
            m_sig_ayY(m_sig_currentMove) = CInt(m_sig_oldY / NorlanorCore.Instance.EnvironmentManager.ScreenScaleFactor)
            m_sig_currentMove += 1
            Invalidate()
        End If

    End Sub

    ''' <summary>
    ''' Returns the first key of the current layout that contains the point, or -1, after removing
    ''' the keys the current type hides. Those are AM/PM in cultures without a designator, time keys
    ''' 6-11 for ShowDate, date keys 0-5 for ShowTime, and clear and enter unless the type is
    ''' ShowSignature. These exclusions mirror what DrawBuffer blanks.
    ''' </summary>
    Private Function FindKeyIndexByPoint(ByVal X As Integer, ByVal Y As Integer) As Integer
        Dim ret As Integer = -1

        Select Case m_CurrentMode
            Case SIPMode.Alpha, SIPMode.AlphaCaps, SIPMode.AlphaExtended, SIPMode.AlphaExtendedCaps, SIPMode.AlphaSymbol, SIPMode.AlphaSymbolCaps
                Dim i As Integer = 0
                Do While ret = -1 AndAlso i < 37
                    If m_rectAlphaKeys(i).Contains(X, Y) Then
                        ret = i
                    End If
                    i += 1
                Loop

            Case SIPMode.Numeric
                Dim numindex As Integer = 0
                Do While ret = -1 AndAlso numindex < 17
                    If m_rectNumericKeys(numindex).Contains(X, Y) Then
                        ret = numindex
                    End If
                    numindex += 1
                Loop
            Case SIPMode.DateTime
                Dim datetimeindex As Integer = 0
                Do While ret = -1 AndAlso datetimeindex < 15
                    If m_rectDateKeys(datetimeindex).Contains(X, Y) Then
                        ret = datetimeindex
                    End If
                    datetimeindex += 1
                Loop
                If (ret = 10 Or ret = 11) AndAlso CultureManager.CurrentCultureInfo.DateTimeFormat.LongTimePattern.IndexOf("t") < 0 Then 'Doesn't use AM/PM 
                    ret = -1
                End If
                If m_SIPType = SipType.ShowDate AndAlso (ret > 5 And ret < 12) Then
                    ret = -1
                End If
                If m_SIPType = SipType.ShowTime AndAlso ret < 6 Then
                    ret = -1
                End If
            Case SIPMode.Signature
                If m_rectSigKeys(0).Contains(X, Y) AndAlso m_SIPType = SipType.ShowSignature Then 'Clear
                    ret = 0
                End If
                If m_rectSigKeys(1).Contains(X, Y) AndAlso m_SIPType = SipType.ShowSignature Then 'Enter
                    ret = 1
                End If
                If m_rectSigKeys(2).Contains(X, Y) Then 'Close
                    ret = 2
                End If
        End Select

        Return ret

    End Function

    ''' <summary>
    ''' Runs the action of m_selectedKeyIndex in the current layout. Alpha keys 30, 31 and 33 only
    ''' change the layer and repaint, and the close keys hide the panel through Enabled. Every other
    ''' alpha and numeric key plays the key sound and sends its text as a keystroke. Date keys step
    ''' or reset SelectedDate, and signature keys clear, save or close the pad.
    ''' </summary>
    Private Sub OnKeyClicked()
        Select Case m_CurrentMode
            Case SIPMode.Alpha, SIPMode.AlphaCaps, SIPMode.AlphaExtended, SIPMode.AlphaExtendedCaps, SIPMode.AlphaSymbol, SIPMode.AlphaSymbolCaps
                Select Case m_selectedKeyIndex
                    Case 30 'Caps
                        ' Caps flips between each lowercase layer and its caps partner, keeping
                        ' the accented or symbol layer.
                        Select Case m_CurrentMode
                            Case SIPMode.Alpha
                                m_CurrentMode = SIPMode.AlphaCaps
                            Case SIPMode.AlphaCaps
                                m_CurrentMode = SIPMode.Alpha
                            Case SIPMode.AlphaExtended
                                m_CurrentMode = SIPMode.AlphaExtendedCaps
                            Case SIPMode.AlphaExtendedCaps
                                m_CurrentMode = SIPMode.AlphaExtended
                            Case SIPMode.AlphaSymbol
                                m_CurrentMode = SIPMode.AlphaSymbolCaps
                            Case SIPMode.AlphaSymbolCaps
                                m_CurrentMode = SIPMode.AlphaSymbol
                        End Select
                        Invalidate()
                    Case 31 'Extended
                        ' The accented key toggles between the plain and accented layers, entering
                        ' from the symbol layer too, and keeps the case, so AlphaSymbolCaps goes
                        ' to AlphaExtendedCaps.
                        Select Case m_CurrentMode
                            Case SIPMode.Alpha, SIPMode.AlphaSymbol
                                m_CurrentMode = SIPMode.AlphaExtended
                            Case SIPMode.AlphaCaps, SIPMode.AlphaSymbolCaps
                                m_CurrentMode = SIPMode.AlphaExtendedCaps
                            Case SIPMode.AlphaExtended
                                m_CurrentMode = SIPMode.Alpha
                            Case SIPMode.AlphaExtendedCaps
                                m_CurrentMode = SIPMode.AlphaCaps
                        End Select
                        Invalidate()
                    Case 33 'Symbol
                        ' The symbol key mirrors the accented key: it toggles between the plain
                        ' and symbol layers, enters from the accented layer, and keeps the case.
                        Select Case m_CurrentMode
                            Case SIPMode.Alpha, SIPMode.AlphaExtended
                                m_CurrentMode = SIPMode.AlphaSymbol
                            Case SIPMode.AlphaCaps, SIPMode.AlphaExtendedCaps
                                m_CurrentMode = SIPMode.AlphaSymbolCaps
                            Case SIPMode.AlphaSymbol
                                m_CurrentMode = SIPMode.Alpha
                            Case SIPMode.AlphaSymbolCaps
                                m_CurrentMode = SIPMode.AlphaCaps
                        End Select
                        Invalidate()
                    Case 36 'Close
                        Enabled = False
                    Case Else
                        NorlanorCore.Instance.DeviceManager.AUDIO_PlayWav(AUDIO_KEYBOARD)
                        ' Covers letters, the period, backspace, enter, space and the arrows,
                        ' whose text SendKeyStroke turns into keys.
                        SendKeyStroke(m_textAlphaKey(m_CurrentMode, m_selectedKeyIndex))
                End Select

            Case SIPMode.Numeric
                If m_selectedKeyIndex = 16 Then 'Close
                    Enabled = False
                Else
                    NorlanorCore.Instance.DeviceManager.AUDIO_PlayWav(AUDIO_KEYBOARD)
                    ' Numeric keys other than close go through SendKeyStroke, so backspace, the
                    ' arrows and enter become virtual keys.
                    SendKeyStroke(m_textNumericKey(m_selectedKeyIndex))
                End If

            Case SIPMode.DateTime
                Select Case m_selectedKeyIndex
                    Case 0 'Plus Day
                        AdjustDate(DateInterval.Day, 1)
                    Case 1 'Minus Day
                        AdjustDate(DateInterval.Day, -1)
                    Case 2 'Plus Month
                        AdjustDate(DateInterval.Month, 1)
                    Case 3 'Minus Month
                        AdjustDate(DateInterval.Month, -1)
                    Case 4 'Plus Year
                        AdjustDate(DateInterval.Year, 1)
                    Case 5 'Minus Year
                        AdjustDate(DateInterval.Year, -1)
                    Case 6 'Plus Hour
                        AdjustDate(DateInterval.Hour, 1)
                    Case 7 'Minus Hour
                        AdjustDate(DateInterval.Hour, -1)
                    Case 8 'Plus Minute
                        AdjustDate(DateInterval.Minute, 1)
                    Case 9 'Minus Minute
                        AdjustDate(DateInterval.Minute, -1)
                    Case 10, 11 'AM and PM
                        ToggleAMPM()
                    Case 12 'Delete 
                        ' Delete empties the linked control and sets its Tag to Date.MinValue
                        ' without changing SelectedDate; with no linked control it does nothing.
                        If m_linkedDateControl Is Nothing Then Exit Sub
                        With m_linkedDateControl
                            .Text = ""
                            .Tag = Date.MinValue
                            .IsDirty = True
                        End With

                    Case 13
                        ' Today sets the date to the current minute directly, then runs the same
                        ' change handling as a step.
                        Dim dt As Date = DateTime.Now
                        m_selectedDate = New DateTime(dt.Year, dt.Month, dt.Day, dt.Hour, dt.Minute, 0)
                        OnSelectedDateChanged()
                    Case 14
                        Enabled = False
                    Case Else
                End Select

            Case SIPMode.Signature
                Select Case m_selectedKeyIndex
                    Case 0 'Clear
                        SignatureData = ""
                    Case 1 'Enter
                        If m_sig_isCaptureOn Then
                            'set data and save data to data source
                            If m_sig_currentMove > 0 Then
                                ' Enter encodes the captured points when capture is on, or stores
                                ' an empty string when there are none, and writes the result to
                                ' the data source. Clearing afterwards through the SignatureData
                                ' setter resets the pad, and for ShowSignature that setter turns
                                ' capture back on because the value is empty. An Enter keystroke
                                ' is then sent to the focused control.
                                EncodeSigData()
                            Else
                                m_signatureData = String.Empty
                            End If
                            SetSignatureToDataSource()
                        End If
                        m_sig_isCaptureOn = False
                        SignatureData = ""
                        SendKeyStroke("{ENTER}")
                    Case 2 'Close
                        ' Close discards unsaved points in the same way and hides the panel.
                        m_sig_isCaptureOn = False
                        SignatureData = ""
                        Enabled = False
                End Select

        End Select

    End Sub

    ''' <summary>
    ''' Named tokens and the period, minus, plus, slash, asterisk and space go out as virtual keys;
    ''' any other text sends its first character through KEYBOARD_SendKey.
    ''' </summary>
    Private Shared Sub SendKeyStroke(ByVal Key As String)
        Select Case Key
            Case "{ENTER}"
                DeviceManager.KEYBOARD_SendVirtualKey(Keys.Enter)
            Case "{BACKSPACE}"
                DeviceManager.KEYBOARD_SendVirtualKey(Keys.Back)
            Case "{LEFT}"
                DeviceManager.KEYBOARD_SendVirtualKey(Keys.Left)
            Case "{RIGHT}"
                DeviceManager.KEYBOARD_SendVirtualKey(Keys.Right)
            Case "."
                DeviceManager.KEYBOARD_SendVirtualKey(Keys.OemPeriod)
            Case "-"
                DeviceManager.KEYBOARD_SendVirtualKey(Keys.OemMinus)
            Case "+"
                DeviceManager.KEYBOARD_SendVirtualKey(Keys.Add)
            Case "/"
                DeviceManager.KEYBOARD_SendVirtualKey(Keys.Divide)
            Case "*"
                DeviceManager.KEYBOARD_SendVirtualKey(Keys.Multiply)
            Case " "
                DeviceManager.KEYBOARD_SendVirtualKey(Keys.Space)
            Case Else
                DeviceManager.KEYBOARD_SendKey(Key.Chars(0))
        End Select
    End Sub

    ''' <summary>
    ''' Repaints and, if a control is linked, stores the DateTime in its Tag and formats its Text.
    ''' The format is DateFormatString when that is non-empty; otherwise it is short date, short
    ''' time or both, by SipType, in the CultureManager culture. Other types leave Text unchanged,
    ''' but the control is marked dirty in every case.
    ''' </summary>
    Private Sub OnSelectedDateChanged()
        Invalidate()

        If Not m_linkedDateControl Is Nothing Then
            m_linkedDateControl.Tag = m_selectedDate
            If m_DateFormatString.Length > 0 Then
                m_linkedDateControl.Text = SelectedDate.ToString(m_DateFormatString, CultureManager.CurrentCultureInfo)
            Else
                Select Case m_SIPType
                    Case SipType.ShowDate
                        m_linkedDateControl.Text = SelectedDate.ToString("d", CultureManager.CurrentCultureInfo)
                    Case SipType.ShowTime
                        m_linkedDateControl.Text = SelectedDate.ToString("t", CultureManager.CurrentCultureInfo)
                    Case SipType.ShowDateTime
                        m_linkedDateControl.Text = SelectedDate.ToString("g", CultureManager.CurrentCultureInfo)
                End Select
            End If
            m_linkedDateControl.IsDirty = True

        End If
    End Sub

    ''' <summary>
    ''' Plays the key sound, steps the date with DateAdd and passes the change on. DateAdd carries
    ''' over into larger units, so 23:30 plus one hour is 00:30 on the next day. A month step from
    ''' day 31 lands on the last day of a shorter month.
    ''' </summary>
    Private Sub AdjustDate(ByVal interval As DateInterval, ByVal increment As Integer)
        NorlanorCore.Instance.DeviceManager.AUDIO_PlayWav(AUDIO_KEYBOARD)
        m_selectedDate = DateAdd(interval, increment, m_selectedDate)
        OnSelectedDateChanged()
    End Sub

    ''' <summary>
    ''' Shifts by 12 hours in the direction that keeps the hour within 0-23, so the day never
    ''' changes: 14:10 becomes 02:10 and 09:45 becomes 21:45.
    ''' </summary>
    Private Sub ToggleAMPM()
        If m_selectedDate.Hour >= 12 Then
            AdjustDate(DateInterval.Hour, -12)
        Else
            AdjustDate(DateInterval.Hour, 12)
        End If
    End Sub

#End Region

#Region " Show Form "

#Region " PInvoke "

    ''' <summary>
    ''' Shadows Form.Show so that showing goes through native calls. The window is placed at its
    ''' current bounds, and a flag is ORed into the value GetWindowLong reads at index -20, so
    ''' existing bits are kept. The window is then shown with command 4, and Enabled calls this
    ''' rather than the base Show.
    ''' </summary>
    Public Shadows Sub Show()
        PInvoke.SetWindowPos(Me.Handle, -1, Me.Left, Me.Top, Me.Width, Me.Height, 16)
        PInvoke.SetWindowLong(Me.Handle, -20, &H8000000 Or PInvoke.GetWindowLong(Me.Handle, -20))
        PInvoke.ShowWindow(Me.Handle, 4)
    End Sub

#End Region

#End Region


#Region " Signature Methods "

    ''' <summary>
    ''' Builds the signature string: a flip-flag character, then the pad width and height divided by
    ''' the screen scale factor, then the X and Y of each captured point in order. Each number goes
    ''' through Base36Util.Encode with a length of 2. Assigning through SignatureData resets the
    ''' point count and marks the pad dirty, so the points must be read before the final assignment.
    ''' </summary>
    Private Sub EncodeSigData()
        Dim tempString As New System.Text.StringBuilder
        Me.m_signatureData = String.Empty
        Dim i As Integer

        If m_sig_isImageFlipped Then
            tempString.Append("1")
        Else
            tempString.Append("0")
        End If

        tempString.Append(Base36Util.Encode(CInt(m_rectSignature.Width / NorlanorCore.Instance.EnvironmentManager.ScreenScaleFactor), 2))
        tempString.Append(Base36Util.Encode(CInt(m_rectSignature.Height / NorlanorCore.Instance.EnvironmentManager.ScreenScaleFactor), 2))

        For i = 0 To m_sig_currentMove - 1
            tempString.Append(Base36Util.Encode(m_sig_ayX(i), 2))
            tempString.Append(Base36Util.Encode(m_sig_ayY(i), 2))
        Next i

        SignatureData = tempString.ToString
    End Sub

#End Region


#Region " Signature Data Source "

    ''' <summary>
    ''' With AutoClearInvalidSignature on, the pad is always emptied and the source is not read.
    ''' Otherwise it loads only when a source and a non-empty property name are both set, reading
    ''' the value through PropertyUtil as a String. Nothing becomes an empty string, which in
    ''' ShowSignature mode leaves capture on.
    ''' </summary>
    Private Sub GetSignatureFromDataSource()
        If Me.m_autoClearInvalidSignature Then
            Me.SignatureData = ""
            Exit Sub
        End If
        If Not m_signatureDataSource Is Nothing AndAlso Not m_signaturePropertyName Is Nothing AndAlso m_signaturePropertyName.Length > 0 Then
            Me.SignatureData = CType(PropertyUtil.GetPropertyValue(m_signatureDataSource, m_signaturePropertyName), String)
            If Me.SignatureData Is Nothing Then Me.SignatureData = ""
        End If
    End Sub

    ''' <summary>
    ''' Writes an empty string in place of data of five characters or fewer, so a signature without
    ''' points is stored blank, then refreshes the linked control. Without both a source and a
    ''' property name, nothing is written or refreshed.
    ''' </summary>
    Private Sub SetSignatureToDataSource()
        If Not m_signatureDataSource Is Nothing AndAlso Not m_signaturePropertyName Is Nothing AndAlso m_signaturePropertyName.Length > 0 Then
            If m_signatureData Is Nothing OrElse m_signatureData.Length <= 5 Then
                PropertyUtil.SetPropertyValue(m_signatureDataSource, m_signaturePropertyName, String.Empty)
            Else
                PropertyUtil.SetPropertyValue(m_signatureDataSource, m_signaturePropertyName, SignatureData)
            End If
            If Me.m_linkedSignatureControl Is Nothing Then Exit Sub
            Me.m_linkedSignatureControl.Refresh()
        End If
    End Sub

#End Region


#Region " Mouse Hold "

    ''' <summary>
    ''' Each tick repeats the held step and switches to the repeat rate. DateInterval.Year has the
    ''' value 0, so year keys repeat every 80 ms, while day, month, hour and minute keys repeat
    ''' every 150 ms.
    ''' </summary>
    Private Sub m_tmrMouseHold_Tick(ByVal sender As Object, ByVal e As System.EventArgs)
        If m_mouseHoldInterval <> 0 Then
            m_tmrMouseHold.Interval = 150
        Else
            m_tmrMouseHold.Interval = 80
        End If
        AdjustDate(m_mouseHoldInterval, m_mouseHoldIncrement)
    End Sub

#End Region

End Class

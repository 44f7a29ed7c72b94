' Implements a screen-sized soft input panel that edits one property of a bound object with one of
' four keypads: a six-layer QWERTY keyboard, a numeric pad, date/time spinners or a signature pad.
' Setting Args chooses the keypad, lays out its key rectangles and loads the property value.
' OnPaint rebuilds one off-screen bitmap when the mode changes and copies it to the screen. Mouse
' handlers hit-test the same rectangles and run a key's action only when it is released over the
' key it was pressed on. OK writes the value back through PropertyUtil, Cancel discards it, and
' both restore the caller's screen orientation before hiding.
Imports System.Text
Imports System.Reflection
Imports System.Drawing.Imaging
Imports Microsoft.WindowsCE.Forms
Imports System.Text.RegularExpressions
Imports Norlanor.Util

''' <summary>
''' Key identities are plain array indices shared by the Initialize, DrawBuffer,
''' FindSelectedKeyIndex and On...KeyClick methods of each mode, so moving or adding a key means
''' changing all four places together.
''' </summary>
Public Class NorlanorSipFull
    Inherits System.Windows.Forms.Form

#Region " Properties and Fields "

    ''' <summary>
    ''' Sound file passed to the device manager on every accepted key release and on every
    ''' auto-repeat tick of a held date spinner.
    ''' </summary>
    Private Const AUDIO_KEYBOARD As String = "norlanor_keyboard.wav"

    ' General Layout Fields
    Private m_btn_width As Integer
    Private m_btn_height As Integer
    Private m_spacer_top_height As Integer
    Private m_spacer_bottom_height As Integer
    Private m_actionBar_Top As Integer
    ''' <summary>
    ''' Vertical layout: the label and text box share the first row, the keypad body starts at
    ''' m_body_top, and the action bar starts at m_actionBar_Top; the constructor computes both
    ''' once.
    ''' </summary>
    Private m_body_top As Integer
    ''' <summary>
    ''' The caller's orientation is kept so Cancel and OK can restore it; m_myScreenOrientation is
    ''' the orientation this form switches to while it is shown.
    ''' </summary>
    Private m_callerScreenOrientation As ScreenOrientation
    Private m_myScreenOrientation As ScreenOrientation
    ''' <summary>
    ''' While true, OnPaint only clears to black, so no frame is drawn with a layout that does not
    ''' match the screen during rotation.
    ''' </summary>
    Private m_isChangingOrientation As Boolean


    ''' <summary>
    ''' Landscape-oriented screen size used for every layout calculation; the constructor swaps the
    ''' physical width and height when the device is in portrait.
    ''' </summary>
    Private m_ScreenWidth As Integer
    Private m_ScreenHeight As Integer

    ' New Fields
    Private m_masks As List(Of Regex)
    ''' <summary>
    ''' m_mask selects a regex in m_masks by its integer value; an m_maxLen of zero or less means no
    ''' length limit in ValidateText.
    ''' </summary>
    Private m_mask As EditMask
    Private m_maxLen As Integer
    Private m_args As ShowSipEventArgs

    ''' <summary>
    ''' Setting Args prepares the form for one edit: it maps the SIP type to a mode and key layout,
    ''' copies the mask, length limit and password character, loads the label, reads the property
    ''' value and invalidates. Assigning Nothing only stores the reference and changes nothing else.
    ''' </summary>
    Public Property Args() As ShowSipEventArgs
        Get
            Return Me.m_args
        End Get
        Set(ByVal value As ShowSipEventArgs)
            Me.m_args = value
            If Me.m_args IsNot Nothing Then
                ' Format strings must be loaded before the date branches below copy one of them
                ' into m_dateFormatString.
                Me.LoadDateFormats()
                If Me.m_args.SipType = SipType.ShowStandard Then
                    Me.m_currentMode = ModeEnum.MODE_ALPHA
                    Me.InitializeKeyAlpha()
                ElseIf Me.m_args.SipType = SipType.ShowNumeric Then
                    Me.m_currentMode = ModeEnum.MODE_NUMERIC
                    Me.InitializeKeyNumeric()
                ElseIf Me.m_args.SipType = SipType.ShowDate Then
                    ' The format chosen here is also used by GetDataValue, AdjustDate and the Now
                    ' key, so it has to be set before GetDataValue runs below.
                    m_dateFormatString = Me.m_strFormatDate
                    Me.m_currentMode = ModeEnum.MODE_DATETIME
                    ' InitializeKeyDate decides which spinners to lay out from Args.Mask, not from
                    ' the SIP type, so the two are expected to agree.
                    Me.InitializeKeyDate()
                ElseIf Me.m_args.SipType = SipType.ShowTime Then
                    m_dateFormatString = Me.m_strFormatTime
                    Me.m_currentMode = ModeEnum.MODE_DATETIME
                    Me.InitializeKeyDate()
                ElseIf Me.m_args.SipType = SipType.ShowDateTime Then
                    m_dateFormatString = Me.m_strFormatDateTime
                    Me.m_currentMode = ModeEnum.MODE_DATETIME
                    Me.InitializeKeyDate()
                ElseIf Me.m_args.SipType = SipType.ShowSignature Then
                    Me.m_currentMode = ModeEnum.MODE_SIGNATURE
                    Me.InitializeKeySignature()
                ElseIf Me.m_args.SipType = SipType.ShowSignatureReadOnly Then
                    Me.m_currentMode = ModeEnum.MODE_SIGNATURE
                    ' Read-only signatures start with capture off; GetDataValue below sets the
                    ' capture state again from the stored value.
                    m_sig_isCaptureOn = False
                    Me.InitializeKeySignature()
                End If
                ' Mask and length limit are copied after layout and before GetDataValue; the value
                ' GetDataValue loads goes straight into the text box and is not checked against
                ' them.
                m_mask = Args.Mask
                Me.m_maxLen = Args.MaxLen
                Me.m_textBox.PasswordChar = Args.PasswordChar

                ' The label comes from the culture resource named by TextRK and is drawn into the
                ' buffer on the next full rebuild.
                Me.m_strLabel = CultureManager.GetString(Me.m_args.TextRK)
                ' GetDataValue relies on m_currentMode and m_dateFormatString chosen above to
                ' decide how to read and show the property value.
                Me.GetDataValue()
                Me.Invalidate()

            End If
        End Set
    End Property


    ' Keyboard Button Bounds
    Private s_scaleFactor As Integer = 1
    ''' <summary>
    ''' The only child control for text entry; every on-screen key edits it through Text,
    ''' SelectionStart and SelectionLength.
    ''' </summary>
    Private m_textBox As TextBox
    ''' <summary>
    ''' Alpha keys: 0-27 characters, 28 shift, 29-33 the bottom bar (Cancel, extended toggle, space,
    ''' symbol toggle, OK), 34-36 the top-right left, right and back keys.
    ''' </summary>
    Private m_rectKeyAlpha(36) As Rectangle '37 keys
    ''' <summary>
    ''' Indexed as (layer, key): the first index equals the ModeEnum value of the six alpha modes,
    ''' the second the character key index 0-27.
    ''' </summary>
    Private m_textKeyAlpha(5, 27) As String '6 modes by 28 letters
    ''' <summary>
    ''' Numeric keys: 0-11 the character keys in three rows of four, 12 Cancel, 13 OK, 14-16 the
    ''' top-right left, right and back keys.
    ''' </summary>
    Private m_rectKeyNumeric(17) As Rectangle '18 keys
    Private m_textKeyNumeric(12) As String '13 letters
    Private m_rectSignature As Rectangle
    ''' <summary>
    ''' Signature keys on the action bar: 0 Cancel, 1 Clear, 2 OK.
    ''' </summary>
    Private m_rectKeySignature(3) As Rectangle
    ''' <summary>
    ''' Date keys: even indices 0-8 are + and odd 1-9 are - for year, month, day, hour and minute,
    ''' one pair per field in that order; 10 Cancel, 11 Now, 12 OK, 13 the top-right clear key.
    ''' </summary>
    Private m_rectKeyDate(14) As Rectangle
    ''' <summary>
    ''' Caption rectangles for Year, Month, Day, Hour and Minute; captions a mask does not use get a
    ''' 1x1 rectangle at the origin.
    ''' </summary>
    Private m_rectTextDate(4) As Rectangle
    Private m_textKeyDate(10) As String
    Private m_rectLabel As Rectangle

    Private m_strLabel As String = "Label Here"
    Private m_strText As String = "Hello World"
    ''' <summary>
    ''' -1 means no key is pressed; otherwise the index found on mouse down, which mouse move and
    ''' mouse up compare with the key under the pointer.
    ''' </summary>
    Private m_selectedKeyIndex As Integer = -1

    ' Drawing Tools/Resources
    Private m_bmpKeyAlpha As Bitmap
    Private m_bmpKeyAction As Bitmap
    Private m_bmpKeyShift As Bitmap
    Private m_bmpKeyLeft As Bitmap
    Private m_bmpKeyRight As Bitmap
    Private m_bmpKeyBack As Bitmap
    Private m_bmpKeySpace As Bitmap
    ''' <summary>
    ''' Off-screen buffer the size of the landscape screen; keys, captions and signature strokes are
    ''' all drawn here, and OnPaint copies it to the form in one call.
    ''' </summary>
    Private m_bmpBuffer As Bitmap
    Private m_gxBuffer As Graphics
    Private m_fontAlpha As Font
    Private m_fontAlphaAction As Font
    Private m_fontLabel As Font
    Private m_fontDateAdjust As Font
    Private m_brushBackColor As SolidBrush
    Private m_brushKeyAlpha As SolidBrush
    Private m_brushKeyAlphaAction As SolidBrush
    Private m_brushLabel As SolidBrush
    Private m_penSig As Pen
    ''' <summary>
    ''' Child control that shows an enlarged copy of the pressed character above its key.
    ''' </summary>
    Private m_selectedKeyOverlay As SelectedKeyOverlay

    ' State Variables
    Private m_SIPType As SipType
    ''' <summary>
    ''' Active keypad; in the six alpha modes its value is also the row of m_textKeyAlpha used for
    ''' drawing and typing.
    ''' </summary>
    Private m_currentMode As ModeEnum
    ''' <summary>
    ''' Mode the buffer was last drawn for; OnPaint rebuilds only when m_currentMode differs from it
    ''' or in date/time mode, so setting it to MODE_NONE forces a rebuild.
    ''' </summary>
    Private m_prevMode As ModeEnum = ModeEnum.MODE_NONE


    Private m_strCancel As String
    Private m_strOK As String
    Private m_strNow As String
    Private m_strClear As String
    Private m_strYear As String
    Private m_strMonth As String
    Private m_strDay As String
    Private m_strHour As String
    Private m_strMinute As String
    Private m_strFormatDate As String
    Private m_strFormatTime As String
    Private m_strFormatDateTime As String

    ''' <summary>
    ''' Encoded signature read from or written to the bound property; a string of five characters or
    ''' fewer is treated as no signature.
    ''' </summary>
    Private m_signatureData As String = String.Empty
    Private m_sig_oldX As Integer
    Private m_sig_oldY As Integer
    ''' <summary>
    ''' Number of points captured so far; it indexes the next free slot of m_sig_ayX and m_sig_ayY
    ''' and is never allowed past m_sig_maxPoints.
    ''' </summary>
    Private m_sig_currentMove As Integer
    ''' <summary>
    ''' Captured points relative to the signature box, divided by the scale and zoom factors; the
    ''' first point of each press has 600 added to Y.
    ''' </summary>
    Private m_sig_ayX(1000) As Integer
    Private m_sig_ayY(1000) As Integer
    Private m_sig_IsMouseDown As Boolean
    ''' <summary>
    ''' When false, presses and drags in the signature box are ignored; it is off for read-only pads
    ''' and while a stored signature is being shown.
    ''' </summary>
    Private m_sig_isCaptureOn As Boolean
    Private m_sig_isImageFlipped As Boolean
    Private m_sig_zoomFactor As Integer = 1
    Private m_sig_maxPoints As Integer = 1000
    ''' <summary>
    ''' Set when the signature box must be redrawn from m_signatureData or the placeholder text;
    ''' DrawSignature clears it.
    ''' </summary>
    Private m_sig_isBufferDirty As Boolean = True

    ''' <summary>
    ''' Date being edited in date/time mode; the text box shows it formatted with
    ''' m_dateFormatString, and OK writes this value rather than the text.
    ''' </summary>
    Private m_date As Date
    Private m_dateFormatString As String = "f"
    ''' <summary>
    ''' Auto-repeat for a held date spinner key: first tick after 700 ms, then every 80 ms for years
    ''' and 150 ms for other fields.
    ''' </summary>
    Private m_tmrMouseHold As Timer
    ''' <summary>
    ''' The DateInterval value, stored as Integer, and the signed step the timer applies on each
    ''' tick.
    ''' </summary>
    Private m_mouseHoldInterval As Integer
    Private m_mouseHoldIncrement As Integer

#End Region

#Region " Constructor "

    ''' <summary>
    ''' Builds everything that does not depend on Args: target orientation, landscape screen size,
    ''' DPI scale, row geometry, text box, drawing buffer, fonts and brushes, key bitmaps, overlay,
    ''' repeat timer and the input-mask list.
    ''' </summary>
    Public Sub New()

        ' Save previous screen orientation
        ' Set current screen orientation
        m_callerScreenOrientation = SystemSettings.ScreenOrientation
        Me.m_myScreenOrientation = Me.m_callerScreenOrientation
        Dim portraitWidth As Integer = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width
        Dim portraitHeight As Integer = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height
        ' Portrait screens get a layout for swapped dimensions and an orientation one quarter turn
        ' on from the caller's; landscape screens keep both.
        If (portraitWidth < portraitHeight) Then
            ' Portrait mode: rotate to landscape
            Me.m_ScreenWidth = portraitHeight
            Me.m_ScreenHeight = portraitWidth
            ' Each case advances 90 degrees and Angle270 wraps to Angle0; for example a 240x320
            ' screen in Angle0 is laid out as 320x240 and shown in Angle90.
            Select Case Me.m_callerScreenOrientation
                Case ScreenOrientation.Angle0
                    Me.m_myScreenOrientation = ScreenOrientation.Angle90
                Case ScreenOrientation.Angle90
                    Me.m_myScreenOrientation = ScreenOrientation.Angle180
                Case ScreenOrientation.Angle180
                    Me.m_myScreenOrientation = ScreenOrientation.Angle270
                Case ScreenOrientation.Angle270
                    Me.m_myScreenOrientation = ScreenOrientation.Angle0
            End Select
        Else
            ' Landscape mode
            Me.m_ScreenWidth = portraitWidth
            Me.m_ScreenHeight = portraitHeight
        End If

        ' Handling Windows CE
        If (System.Environment.OSVersion.Platform = System.PlatformID.WinCE) Then
            ' On Windows CE the form covers the whole screen with no caption or border, so buffer
            ' coordinates line up with screen coordinates.
            Me.MinimizeBox = False
            Me.MaximizeBox = False
            Me.ControlBox = False
            Me.FormBorderStyle = FormBorderStyle.None
            Me.WindowState = FormWindowState.Maximized
            Me.Text = ""
        End If

        Dim g As Graphics = Me.CreateGraphics()
        ' DPI relative to 96 is rounded to an integer by CInt, e.g. 96 dpi gives 1 and 192 dpi
        ' gives 2; every pixel constant multiplied by s_scaleFactor depends on this.
        Dim dpiX As Double = g.DpiX / 96.0
        g.Dispose()
        ' We are assigning equal scale factors in both directions
        s_scaleFactor = CInt(dpiX)


        ' Coordinate Calculations.
        m_btn_width = m_ScreenWidth \ 10
        ' Ten button columns span the width; five rows (label and text, three body rows, action
        ' bar) share the height, each a multiple of 16 pixels. For 480x272: width 48, height
        ' Floor(272 / 80) = 3 times 16 = 48, leaving 32 pixels split 16 above and 16 below the
        ' body, so body top is 64 and action bar top 224.
        m_btn_height = CInt(Math.Floor(m_ScreenHeight / 16 / 5) * 16)
        m_spacer_top_height = (m_ScreenHeight - (m_btn_height * 5)) \ 2
        ' The bottom spacer takes any odd pixel lost by the integer halving above, so rows and
        ' spacers add up to the full height.
        m_spacer_bottom_height = m_ScreenHeight - m_btn_height * 5 - m_spacer_top_height
        m_body_top = m_btn_height + m_spacer_top_height
        m_actionBar_Top = m_body_top + (m_btn_height * 3) + m_spacer_bottom_height


        m_textBox = New TextBox

        With m_textBox
            ' The text box fills the lower half of the first row and stops three button widths
            ' short of the right edge, leaving room for the top-right keys.
            .Bounds = New Rectangle(5 * s_scaleFactor, m_btn_height \ 2, Me.m_ScreenWidth - Me.m_btn_width * 3 - 10 * s_scaleFactor, m_btn_height \ 2)
            .Font = New Font(FontFamily.GenericSansSerif, 12, FontStyle.Bold)
            .Parent = Me
        End With

        ' The label fills the upper half of the first row, directly above the text box and with
        ' the same width.
        m_rectLabel = New Rectangle(5 * s_scaleFactor, 0, m_ScreenWidth - m_btn_width * 3 - 10 * s_scaleFactor, m_btn_height \ 2)

        m_bmpBuffer = New Bitmap(Me.m_ScreenWidth, Me.m_ScreenHeight)
        m_gxBuffer = Graphics.FromImage(m_bmpBuffer)

        m_fontAlpha = New Font(FontFamily.GenericMonospace, 16, FontStyle.Bold)
        m_fontAlphaAction = New Font(FontFamily.GenericSansSerif, 12, FontStyle.Bold)
        m_fontLabel = New Font(FontFamily.GenericSansSerif, 12, FontStyle.Bold)
        m_fontDateAdjust = New Font(FontFamily.GenericSansSerif, 24, FontStyle.Bold)
        m_brushBackColor = New SolidBrush(Color.Black)
        m_brushKeyAlpha = New SolidBrush(Color.Black)
        m_brushKeyAlphaAction = New SolidBrush(Color.White)
        m_brushLabel = New SolidBrush(Color.White)
        ' Pen for live strokes; its color is also used when a stored signature is rendered.
        m_penSig = New Pen(Color.Black, NorlanorDraw.ScaleCoordinate(3))

        ' InitializeBitmaps needs the button size and may replace the fonts created just above, so
        ' it has to run after both.
        InitializeBitmaps()

        'Selected Key Overlay
        m_selectedKeyOverlay = New SelectedKeyOverlay()
        ' The overlay starts hidden; OnMouseDown positions and shows it for character keys only.
        With m_selectedKeyOverlay
            .Font = New Font(FontFamily.GenericMonospace, 36, FontStyle.Bold)
            .Visible = False
            .Parent = Me
            .BringToFront()
        End With

        'Initialize Tools
        Me.m_tmrMouseHold = New Timer()
        ' Delay before the first auto-repeat step; OnMouseUp and OnMouseMove put it back to 700
        ' after the tick handler shortens it.
        Me.m_tmrMouseHold.Interval = 700
        AddHandler Me.m_tmrMouseHold.Tick, AddressOf Me.m_tmrMouseHold_Tick

        Me.m_date = Date.Now

        'Intialize Masks
        Me.m_masks = New List(Of Regex)
        ' List position defines the mapping from EditMask values: 0 anything, 1 unsigned digits, 2
        ' unsigned decimal with at most two fractional digits, 3 unsigned decimal, 4 optionally
        ' signed integer, 5 signed decimal with at most two fractional digits, 6 signed decimal.
        ' Every pattern matches the empty string, so emptying a field always passes the mask.
        Me.m_masks.Add(New Regex("(^.*$)"))                         '<--None
        Me.m_masks.Add(New Regex("^[0-9]*$"))                       '<--Integers
        ' For example "12.3" and ".45" match, while "12.345" fails because {0,2} limits the
        ' fractional digits.
        Me.m_masks.Add(New Regex("^[0-9]*\.?[0-9]{0,2}$"))          '<--UFloat
        Me.m_masks.Add(New Regex("(^\d*\.?\d*$)|(^\d*$)|(^\.?\d*$)"))
        Me.m_masks.Add(New Regex("^[+-]?\d*$"))                              '<--SInteger
        Me.m_masks.Add(New Regex("^[+-]?[0-9]*\.?[0-9]{0,2}$"))              '<--SFloat
        Me.m_masks.Add(New Regex("(^[+-]?\d*\.?\d*$)|(^[+-]?\d*$)|(^[+-]?\.?\d*$)"))
    End Sub

#End Region

#Region " Form/Control Event Handlers "

    ''' <summary>
    ''' Hides the text box and blanks painting while the orientation switches, so the first paints
    ''' after MyBase.Show do not draw the landscape layout on an unrotated screen; the flag is
    ''' cleared and a full repaint requested once the orientation is set.
    ''' </summary>
    Overloads Sub Show()


        If Me.m_myScreenOrientation.Equals(Me.m_callerScreenOrientation) = False Then
            Me.m_isChangingOrientation = True
            Me.m_textBox.Visible = False
        End If

        MyBase.Show()
        SystemSettings.ScreenOrientation = Me.m_myScreenOrientation

        Me.m_isChangingOrientation = False

        Me.Invalidate()
    End Sub

    Protected Overrides Sub OnGotFocus(ByVal e As System.EventArgs)
        MyBase.OnGotFocus(e)
    End Sub

    ''' <summary>
    ''' Chooses key bitmaps by button size: three size groups load prebuilt PNG resources, and every
    ''' other size draws the keys at runtime with DrawButton and the arrow helpers. Action, space
    ''' and shift bitmaps are two buttons wide or tall to match their double-size key rectangles.
    ''' </summary>
    Private Sub InitializeBitmaps()
        Me.BackColor = Color.Black

        Dim marginWidth As Integer = 2 * s_scaleFactor
        Dim borderWidth As Integer = 2 * s_scaleFactor
        Dim outerRadius As Integer = 10 * s_scaleFactor
        Dim innerRadius As Integer = 10 * s_scaleFactor


        Dim borderColor As Color = Color.White
        Dim fillColor As Color = Color.Silver
        Dim actionFillColor As Color = Color.White
        Dim actionTextColor As Color = Color.Black

        If m_btn_width = 48 AndAlso m_btn_height = 48 Then

            m_bmpKeyAlpha = New Bitmap(Assembly.GetExecutingAssembly().GetManifestResourceStream("keyboard_black_alpha_48_48.png"))
            m_bmpKeyAction = New Bitmap(Assembly.GetExecutingAssembly().GetManifestResourceStream("keyboard_black_96_48.png"))
            m_bmpKeySpace = New Bitmap(Assembly.GetExecutingAssembly().GetManifestResourceStream("keyboard_black_round_96_48.png"))
            m_bmpKeyBack = New Bitmap(Assembly.GetExecutingAssembly().GetManifestResourceStream("keyboard_black_back_48_48.png"))
            m_bmpKeyLeft = New Bitmap(Assembly.GetExecutingAssembly().GetManifestResourceStream("keyboard_black_left_48_48.png"))
            m_bmpKeyRight = New Bitmap(Assembly.GetExecutingAssembly().GetManifestResourceStream("keyboard_black_right_48_48.png"))
            m_bmpKeyShift = New Bitmap(Assembly.GetExecutingAssembly().GetManifestResourceStream("keyboard_black_shift_48_96.png"))

        ElseIf m_btn_width = 32 AndAlso m_btn_height = 48 OrElse m_btn_width = 64 AndAlso m_btn_height = 96 Then

            m_bmpKeyAlpha = New Bitmap(Assembly.GetExecutingAssembly().GetManifestResourceStream("keyboard_black_alpha_32_48.png"))
            m_bmpKeyAction = New Bitmap(Assembly.GetExecutingAssembly().GetManifestResourceStream("keyboard_black_64_48.png"))
            m_bmpKeySpace = New Bitmap(Assembly.GetExecutingAssembly().GetManifestResourceStream("keyboard_black_round_64_48.png"))
            m_bmpKeyBack = New Bitmap(Assembly.GetExecutingAssembly().GetManifestResourceStream("keyboard_black_back_32_48.png"))
            m_bmpKeyLeft = New Bitmap(Assembly.GetExecutingAssembly().GetManifestResourceStream("keyboard_black_left_32_48.png"))
            m_bmpKeyRight = New Bitmap(Assembly.GetExecutingAssembly().GetManifestResourceStream("keyboard_black_right_32_48.png"))
            m_bmpKeyShift = New Bitmap(Assembly.GetExecutingAssembly().GetManifestResourceStream("keyboard_black_shift_32_96.png"))

        ElseIf m_btn_width = 80 AndAlso m_btn_height = 96 Then

            m_bmpKeyAlpha = New Bitmap(Assembly.GetExecutingAssembly().GetManifestResourceStream("keyboard_black_alpha_80_96.png"))
            m_bmpKeyAction = New Bitmap(Assembly.GetExecutingAssembly().GetManifestResourceStream("keyboard_black_160_96.png"))
            m_bmpKeySpace = New Bitmap(Assembly.GetExecutingAssembly().GetManifestResourceStream("keyboard_black_round_160_96.png"))
            m_bmpKeyBack = New Bitmap(Assembly.GetExecutingAssembly().GetManifestResourceStream("keyboard_black_back_80_96.png"))
            m_bmpKeyLeft = New Bitmap(Assembly.GetExecutingAssembly().GetManifestResourceStream("keyboard_black_left_80_96.png"))
            m_bmpKeyRight = New Bitmap(Assembly.GetExecutingAssembly().GetManifestResourceStream("keyboard_black_right_80_96.png"))
            m_bmpKeyShift = New Bitmap(Assembly.GetExecutingAssembly().GetManifestResourceStream("keyboard_black_shift_80_192.png"))

            ' The largest buttons also get larger fonts; the fonts created in the constructor are
            ' disposed before being replaced.
            If Not m_fontAlpha Is Nothing Then
                m_fontAlpha.Dispose()
            End If
            m_fontAlpha = New Font(FontFamily.GenericMonospace, 22, FontStyle.Bold)

            If Not m_fontAlphaAction Is Nothing Then
                m_fontAlphaAction.Dispose()
            End If
            m_fontAlphaAction = New Font(FontFamily.GenericSansSerif, 18, FontStyle.Bold)

            If Not m_fontLabel Is Nothing Then
                m_fontLabel.Dispose()
            End If
            m_fontLabel = New Font(FontFamily.GenericSansSerif, 16, FontStyle.Bold)

        Else

            ' Runtime drawing: character keys get a silver gradient with a white border, while
            ' action-style keys pass White as border and Black as fill, giving a dark key with a
            ' white outline.
            m_bmpKeyAlpha = New Bitmap(m_btn_width, m_btn_height)
            DrawButton(m_bmpKeyAlpha, Me.BackColor, borderColor, fillColor, marginWidth, borderWidth, outerRadius, innerRadius)

            m_bmpKeyAction = New Bitmap(m_btn_width * 2, m_btn_height)
            DrawButton(m_bmpKeyAction, Me.BackColor, actionFillColor, actionTextColor, marginWidth, borderWidth, outerRadius, innerRadius)

            m_bmpKeySpace = New Bitmap(m_btn_width * 2, m_btn_height)
            DrawButton(m_bmpKeySpace, Me.BackColor, borderColor, fillColor, marginWidth, borderWidth, outerRadius, innerRadius)

            m_bmpKeyShift = New Bitmap(m_btn_width, m_btn_height * 2)
            DrawButton(m_bmpKeyShift, Me.BackColor, actionFillColor, actionTextColor, marginWidth, borderWidth, outerRadius, innerRadius)
            DrawUpArrow(m_bmpKeyShift, actionFillColor)

            m_bmpKeyBack = New Bitmap(m_btn_width, m_btn_height)
            DrawButton(m_bmpKeyBack, Me.BackColor, actionFillColor, actionTextColor, marginWidth, borderWidth, outerRadius, innerRadius)
            DrawBackArrow(m_bmpKeyBack, actionFillColor, actionTextColor)

            m_bmpKeyLeft = New Bitmap(m_btn_width, m_btn_height)
            DrawButton(m_bmpKeyLeft, Me.BackColor, actionFillColor, actionTextColor, marginWidth, borderWidth, outerRadius, 6)
            DrawLeftArrow(m_bmpKeyLeft, actionFillColor)

            m_bmpKeyRight = New Bitmap(m_btn_width, m_btn_height)
            DrawButton(m_bmpKeyRight, Me.BackColor, actionFillColor, actionTextColor, marginWidth, borderWidth, outerRadius, 6)
            DrawRightArrow(m_bmpKeyRight, actionFillColor)
        End If
    End Sub

#End Region

#Region " Custom Keyboard Resources "

    ''' <summary>
    ''' Clears the whole bitmap to the back color, fills the area inside MarginWidth with a gradient
    ''' between a lighter and a darker shade of FillColor, and outlines that same area with
    ''' BorderColor.
    ''' </summary>
    Private Shared Sub DrawButton(ByVal b As Bitmap, ByVal BackColor As Color, ByVal BorderColor As Color, ByVal FillColor As Color, ByVal MarginWidth As Integer, ByVal BorderWidth As Integer, ByVal OuterCornerRadius As Integer, ByVal InnerCornerRadius As Integer)

        ' Prepare our tools
        Dim borderBrush As New SolidBrush(BorderColor)
        Dim borderPen As New Pen(BorderColor)
        Dim fillBrush As New SolidBrush(FillColor)

        ' Prepare graphics
        Dim g As Graphics = Graphics.FromImage(b)
        g.Clear(BackColor)

        ' c1 is FillColor brightened by 50 per channel and c2 darkened by 40, each clamped to
        ' 0-255; Silver (192 per channel) gives 242 and 152, Black gives 50 and 0.
        Dim r As Integer = FillColor.R + 50
        If r > 255 Then
            r = 255
        End If
        Dim gr As Integer = FillColor.G + 50
        If gr > 255 Then
            gr = 255
        End If
        Dim bl As Integer = FillColor.B + 50
        If bl > 255 Then
            bl = 255
        End If
        Dim c1 As Color = Color.FromArgb(r, gr, bl)

        r = FillColor.R - 40
        If r < 0 Then
            r = 0
        End If
        gr = FillColor.G - 40
        If gr < 0 Then
            gr = 0
        End If
        bl = FillColor.B - 40
        If bl < 0 Then
            bl = 0
        End If
        Dim c2 As Color = Color.FromArgb(r, gr, bl)

        ' Draw interior decorations (This includes the illusion of hilite and shadow)
        NorlanorDraw.FillRectangleGradient( _
        New Rectangle(MarginWidth, MarginWidth, _
        b.Width - MarginWidth * 2, _
        b.Height - MarginWidth * 2), _
        c1, c2, g)

        ' The outline uses the same rectangle as the gradient, inset by MarginWidth on every side.
        g.DrawRectangle(borderPen, MarginWidth, MarginWidth, _
        b.Width - MarginWidth * 2, _
        b.Height - MarginWidth * 2)

        g.Dispose()
        borderBrush.Dispose()
        borderPen.Dispose()
        fillBrush.Dispose()
    End Sub

    ''' <summary>
    ''' Draws a left-pointing head and bar in fillColor and then an X in xColor to make the
    ''' backspace key; all sizes come from the bitmap width, with arrowRadius a quarter of it.
    ''' </summary>
    Private Shared Sub DrawBackArrow(ByVal b As Bitmap, ByVal fillColor As Color, ByVal xColor As Color)

        Dim g As Graphics = Graphics.FromImage(b)

        Dim fillBrush As New SolidBrush(fillColor)
        Dim xBrush As New SolidBrush(xColor)

        ' Draw arrow
        Dim centerX As Integer = b.Width \ 2
        Dim centerY As Integer = b.Height \ 2
        Dim arrowRadius As Integer = b.Width \ 4
        Dim ayPoints(3) As Point
        ayPoints(0) = New Point(arrowRadius, centerY)
        ayPoints(1) = New Point(centerX, centerY - centerX - arrowRadius)
        ayPoints(2) = New Point(centerX, centerY + centerX - arrowRadius)
        ayPoints(3) = New Point(arrowRadius, centerY)
        g.FillPolygon(fillBrush, ayPoints)
        Dim rect As New Rectangle(centerX, centerY - centerX - arrowRadius, arrowRadius, arrowRadius * 2)
        g.FillRectangle(fillBrush, rect)
        ' Shifting the text rectangle 5 pixels right moves the centered X right of the bitmap's
        ' center, toward the body of the arrow.
        rect = New Rectangle(5, 0, b.Width, b.Height)
        NorlanorDraw.DrawStringAligned("X", New Font(FontFamily.GenericSansSerif, 11, FontStyle.Bold), xBrush, Alignment.MidCenter, rect, g)

        g.Dispose()
        fillBrush.Dispose()
        xBrush.Dispose()
    End Sub

    ''' <summary>
    ''' The tip sits a quarter width in from the left on the vertical center, the head's base lies
    ''' on the horizontal center, and a shaft runs a quarter width to the right of it.
    ''' </summary>
    Private Shared Sub DrawLeftArrow(ByVal b As Bitmap, ByVal fillColor As Color)
        Dim g As Graphics = Graphics.FromImage(b)

        Dim fillBrush As New SolidBrush(fillColor)

        ' Draw arrow
        Dim centerX As Integer = b.Width \ 2
        Dim centerY As Integer = b.Height \ 2
        Dim arrowRadius As Integer = b.Width \ 4
        Dim ayPoints(3) As Point
        ayPoints(0) = New Point(arrowRadius, centerY)
        ayPoints(1) = New Point(centerX, centerY - centerX - arrowRadius)
        ayPoints(2) = New Point(centerX, centerY + centerX - arrowRadius)
        ayPoints(3) = New Point(arrowRadius, centerY)
        g.FillPolygon(fillBrush, ayPoints)
        ' The shaft is 7 pixels tall starting 3 above centerY, so it is centered on the same line
        ' as the tip.
        Dim rect As New Rectangle(centerX, centerY - 3, arrowRadius, 7)
        g.FillRectangle(fillBrush, rect)

        g.Dispose()
        fillBrush.Dispose()
    End Sub

    ''' <summary>
    ''' Mirror of DrawLeftArrow: the tip is a quarter width in from the right edge and the shaft
    ''' lies left of the center.
    ''' </summary>
    Private Shared Sub DrawRightArrow(ByVal b As Bitmap, ByVal fillColor As Color)
        Dim g As Graphics = Graphics.FromImage(b)

        Dim fillBrush As New SolidBrush(fillColor)

        ' Draw arrow
        Dim centerX As Integer = b.Width \ 2
        Dim centerY As Integer = b.Height \ 2
        Dim arrowRadius As Integer = b.Width \ 4
        Dim ayPoints(3) As Point
        ayPoints(0) = New Point(b.Width - arrowRadius, centerY)
        ayPoints(1) = New Point(centerX, centerY - centerX - arrowRadius)
        ayPoints(2) = New Point(centerX, centerY + centerX - arrowRadius)
        ayPoints(3) = New Point(b.Width - arrowRadius, centerY)
        g.FillPolygon(fillBrush, ayPoints)
        Dim rect As New Rectangle(centerX - arrowRadius, centerY - 3, arrowRadius, 7)
        g.FillRectangle(fillBrush, rect)

        g.Dispose()
        fillBrush.Dispose()
    End Sub

    ''' <summary>
    ''' Meant for the double-height shift bitmap: the tip is arrowRadius above the center, the base
    ''' spans arrowRadius either side on the center line, and a 7-pixel stem runs arrowRadius down
    ''' from the center.
    ''' </summary>
    Private Shared Sub DrawUpArrow(ByVal b As Bitmap, ByVal fillColor As Color)
        Dim g As Graphics = Graphics.FromImage(b)

        Dim fillBrush As New SolidBrush(fillColor)

        ' Draw arrow
        Dim centerX As Integer = b.Width \ 2
        Dim centerY As Integer = b.Height \ 2
        Dim arrowRadius As Integer = b.Width \ 4
        Dim ayPoints(3) As Point
        ayPoints(0) = New Point(centerX, centerY - arrowRadius)
        ayPoints(1) = New Point(centerX - arrowRadius, centerY)
        ayPoints(2) = New Point(centerX + arrowRadius, centerY)
        ayPoints(3) = New Point(centerX, centerY - arrowRadius)
        g.FillPolygon(fillBrush, ayPoints)
        Dim rect As New Rectangle(centerX - 3, centerY, 7, arrowRadius)
        g.FillRectangle(fillBrush, rect)

        g.Dispose()
        fillBrush.Dispose()
    End Sub

#End Region

#Region " Key Layout Calculators "

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)
    End Sub

    ''' <summary>
    ''' Places Cancel, Clear and OK on the action bar at columns 0, 4 and 8, each two buttons wide,
    ''' and sizes the signature box to fit between the label and the action bar, capped at 1200x600
    ''' and centered.
    ''' </summary>
    Private Sub InitializeKeySignature()
        With m_rectKeySignature(0)
            .X = 0
            .Y = m_actionBar_Top
            .Width = m_btn_width * 2
            .Height = m_btn_height
        End With

        With m_rectKeySignature(1)
            .X = m_btn_width * 4
            .Y = m_actionBar_Top
            .Width = m_btn_width * 2
            .Height = m_btn_height
        End With

        With m_rectKeySignature(2)
            .X = m_btn_width * 8
            .Y = m_actionBar_Top
            .Width = m_btn_width * 2
            .Height = m_btn_height
        End With

        Dim sigWidth As Integer = Me.m_ScreenWidth - NorlanorDraw.ScaleCoordinate(40)
        ' Height left below the label after one further button height; for the 480x272 layout, 224
        ' - 24 - 48 = 152.
        Dim sigHeight As Integer = Me.m_actionBar_Top - Me.m_rectLabel.Height - Me.m_btn_height
        If sigWidth > 1200 Then sigWidth = 1200
        If sigHeight > 600 Then sigHeight = 600

        ' Centered horizontally; vertically centered in the band from half a button height down to
        ' the action bar, e.g. 24 + (224 - 24 - 152) \ 2 = 48.
        m_rectSignature = New Rectangle((Me.m_ScreenWidth - sigWidth) \ 2, (Me.m_btn_height \ 2) + (Me.m_actionBar_Top - (Me.m_btn_height \ 2) - sigHeight) \ 2, sigWidth, sigHeight)

    End Sub

    ''' <summary>
    ''' Same action bar layout, but the box size comes from a table keyed by exact screen width
    ''' (250x120 for widths not listed), capped at 510x256, and the zoom factor is reset to 1.
    ''' </summary>
    Private Sub ORIGInitializeKeySignature()
        With m_rectKeySignature(0)
            .X = 0
            .Y = m_actionBar_Top
            .Width = m_btn_width * 2
            .Height = m_btn_height
        End With

        With m_rectKeySignature(1)
            .X = m_btn_width * 4
            .Y = m_actionBar_Top
            .Width = m_btn_width * 2
            .Height = m_btn_height
        End With

        With m_rectKeySignature(2)
            .X = m_btn_width * 8
            .Y = m_actionBar_Top
            .Width = m_btn_width * 2
            .Height = m_btn_height
        End With

        ' Replaced below once the size has been chosen.
        m_rectSignature = New Rectangle(20, 48, 440, 160)

        Dim sigWidth As Integer
        Dim sigHeight As Integer
        Select Case Me.m_ScreenWidth
            Case 800
                sigWidth = 500
                sigHeight = 240
            Case 480
                sigWidth = 440
                sigHeight = 150
            Case 320
                sigWidth = 250
                sigHeight = 120
            Case 640
                sigWidth = 500
                sigHeight = 240
            Case 240
                sigWidth = 220
                sigHeight = 120
            Case 272
                sigWidth = 250
                sigHeight = 120
            Case Else
                sigWidth = 250
                sigHeight = 120
        End Select
        If sigHeight > 256 Then sigHeight = 256
        If sigWidth > 510 Then sigWidth = 510

        m_rectSignature = New Rectangle((m_ScreenWidth - sigWidth) \ 2, (m_btn_height \ 2) + (m_actionBar_Top - (m_btn_height \ 2) - sigHeight) \ 2, sigWidth, sigHeight)
        Me.m_sig_zoomFactor = 1
    End Sub

    ''' <summary>
    ''' Lays out spinner keys, captions and the four fixed keys from Args.Mask. Key i sits in column
    ''' i \ 2, with even indices on the + row and odd indices on the - row under it; the columns are
    ''' year, month, day, hour and minute, and only the columns a mask uses are centered on screen.
    ''' </summary>
    Private Sub InitializeKeyDate()
        Dim offset As Integer
        Select Case Me.Args.Mask
            Case EditMask.Dates
                ' Dates: three columns (six button widths) centered; rectangles 6-9 are still
                ' computed, but DrawBufferDate and FindSelectedKeyIndex only use 0-5 for this
                ' mask.
                offset = (Me.m_ScreenWidth - (Me.m_btn_width * 6)) \ 2
                'Up and down arrows
                Dim i As Integer = 0
                For x As Integer = 0 To 4
                    For y As Integer = 0 To 1
                        With m_rectKeyDate(i)
                            .X = offset + x * (m_btn_width * 2)
                            ' Spinner rows start one row below the body top, because the captions
                            ' take the first body row.
                            .Y = m_body_top + m_btn_height + y * m_btn_height
                            .Width = m_btn_width * 2
                            .Height = m_btn_height
                        End With
                        i += 1
                    Next
                Next
                'Text
                For x As Integer = 0 To 2
                    With m_rectTextDate(x)
                        .X = offset + x * (m_btn_width * 2)
                        .Y = m_body_top
                        .Width = m_btn_width * 2
                        .Height = m_btn_height
                    End With
                Next
                'Time is not displayed, make it invisible.
                With m_rectTextDate(3)
                    .X = 0
                    .Y = 0
                    .Width = 1
                    .Height = 1
                End With
                With m_rectTextDate(4)
                    .X = 0
                    .Y = 0
                    .Width = 1
                    .Height = 1
                End With
            Case EditMask.Times
                ' Times: two columns (four widths) centered. Keys 6-9 use x - 3, so the hour
                ' column lands at offset and the minute column one double width further; keys 0-5
                ' shrink to 1x1 at the origin.
                offset = (Me.m_ScreenWidth - (Me.m_btn_width * 4)) \ 2
                'Up and down arrows
                Dim i As Integer = 0
                For x As Integer = 0 To 4
                    For y As Integer = 0 To 1
                        If i >= 6 Then
                            With m_rectKeyDate(i)
                                .X = offset + (x - 3) * (m_btn_width * 2)
                                .Y = m_body_top + m_btn_height + y * m_btn_height
                                .Width = m_btn_width * 2
                                .Height = m_btn_height
                            End With
                        Else
                            'Invisible
                            With m_rectKeyDate(i)
                                .X = 0
                                .Y = 0
                                .Width = 1
                                .Height = 1
                            End With
                        End If
                        i += 1
                    Next
                Next
                'Text
                For x As Integer = 0 To 2
                    'Invisible (time shown on last two columns)
                    With m_rectTextDate(x)
                        .X = 0
                        .Y = 0
                        .Width = 1
                        .Height = 1
                    End With
                Next
                With m_rectTextDate(3)
                    .X = offset
                    .Y = m_body_top
                    .Width = m_btn_width * 2
                    .Height = m_btn_height
                End With
                With m_rectTextDate(4)
                    .X = offset + m_btn_width * 2
                    .Y = m_body_top
                    .Width = m_btn_width * 2
                    .Height = m_btn_height
                End With
            Case EditMask.DateTimes
                ' DateTimes: all five columns span ten button widths, so offset only takes up the
                ' pixels lost when the width was divided by 10, e.g. (485 - 480) \ 2 = 2.
                offset = (Me.m_ScreenWidth - (Me.m_btn_width * 10)) \ 2
                'Up and down arrows
                Dim i As Integer = 0
                For x As Integer = 0 To 4
                    For y As Integer = 0 To 1
                        With m_rectKeyDate(i)
                            .X = offset + x * (m_btn_width * 2)
                            .Y = m_body_top + m_btn_height + y * m_btn_height
                            .Width = m_btn_width * 2
                            .Height = m_btn_height
                        End With
                        i += 1
                    Next
                Next
                'Text
                For x As Integer = 0 To 4
                    With m_rectTextDate(x)
                        .X = offset + x * (m_btn_width * 2)
                        .Y = m_body_top
                        .Width = m_btn_width * 2
                        .Height = m_btn_height
                    End With
                Next

        End Select

        'Action Buttons
        With m_rectKeyDate(10)
            .X = 0
            .Y = m_actionBar_Top
            .Width = m_btn_width * 2
            .Height = m_btn_height
        End With

        ' Now sits at column 4 of the ten-column grid, between Cancel at column 0 and OK at column
        ' 8.
        With m_rectKeyDate(11)
            .X = m_btn_width * 4
            .Y = m_actionBar_Top
            .Width = m_btn_width * 2
            .Height = m_btn_height
        End With

        With m_rectKeyDate(12)
            .X = m_btn_width * 8
            .Y = m_actionBar_Top
            .Width = m_btn_width * 2
            .Height = m_btn_height
        End With

        'Top Right
        With m_rectKeyDate(13)
            ' Date/time has only one top-right key, which is why OnPaint widens the text box to
            ' leave just one button width free.
            .X = m_ScreenWidth - m_btn_width
            .Y = 0
            .Width = m_btn_width
            .Height = m_btn_height
        End With

        ' Labels follow the even/odd rule: even indices increase and odd indices decrease,
        ' matching OnDateKeyClick and the auto-repeat steps set in OnMouseDown.
        m_textKeyDate(0) = "+"
        m_textKeyDate(1) = "-"
        m_textKeyDate(2) = "+"
        m_textKeyDate(3) = "-"
        m_textKeyDate(4) = "+"
        m_textKeyDate(5) = "-"
        m_textKeyDate(6) = "+"
        m_textKeyDate(7) = "-"
        m_textKeyDate(8) = "+"
        m_textKeyDate(9) = "-"

    End Sub

    ''' <summary>
    ''' Lays out twelve double-width keys in three rows of four with equal gaps, Cancel and OK at
    ''' the ends of the action bar, and left, right and back at the top right. The gap is a quarter
    ''' of the width left after eight button widths: 480 - 384 = 96 gives 24, so keys start at 12,
    ''' 132, 252 and 372.
    ''' </summary>
    Private Sub InitializeKeyNumeric()
        Dim offset As Integer = (Me.m_ScreenWidth - (Me.m_btn_width * 8)) \ 4
        Dim i As Integer = 0
        For y As Integer = 0 To 2
            Dim x As Integer = 0
            Do While (x <= 3)
                With m_rectKeyNumeric(i)
                    .X = (offset \ 2) + x * (m_btn_width * 2 + offset)
                    .Y = m_body_top + y * m_btn_height
                    .Width = m_btn_width * 2
                    .Height = m_btn_height
                End With
                i += 1
                x += 1
            Loop
        Next
        'Action Buttons
        With m_rectKeyNumeric(12)
            .X = offset \ 2
            .Y = m_actionBar_Top
            .Width = m_btn_width * 2
            .Height = m_btn_height
        End With
        With m_rectKeyNumeric(13)
            ' OK mirrors Cancel, with the same half-gap margin measured from the right edge.
            .X = m_ScreenWidth - (offset \ 2) - (m_btn_width * 2)
            .Y = m_actionBar_Top
            .Width = m_btn_width * 2
            .Height = m_btn_height
        End With
        'Top Right
        For x As Integer = 14 To 16
            With m_rectKeyNumeric(x)
                ' Keys 14, 15 and 16 fill the last three columns of the top row, the space the
                ' text box leaves free.
                .X = m_ScreenWidth - (m_btn_width * 3) + ((x - 14) * m_btn_width)
                .Y = 0
                .Width = m_btn_width
                .Height = m_btn_height
            End With
        Next

        'Update Characters
        m_textKeyNumeric(0) = "1"
        ' Rows read 1 2 3 -, 4 5 6 ., 7 8 9 0; the minus and point keys still have to pass the
        ' mask check in AddText.
        m_textKeyNumeric(1) = "2"
        m_textKeyNumeric(2) = "3"
        m_textKeyNumeric(3) = "-"
        m_textKeyNumeric(4) = "4"
        m_textKeyNumeric(5) = "5"
        m_textKeyNumeric(6) = "6"
        m_textKeyNumeric(7) = "."
        m_textKeyNumeric(8) = "7"
        m_textKeyNumeric(9) = "8"
        m_textKeyNumeric(10) = "9"
        m_textKeyNumeric(11) = "0"
    End Sub

    ''' <summary>
    ''' Builds the QWERTY layout and the character tables of all six alpha layers. Rows 1 and 2 skip
    ''' column 0, which the double-height shift key 28 covers, so the rows hold 10, 9 and 9 keys:
    ''' indices 0-9, 10-18 and 19-27.
    ''' </summary>
    Private Sub InitializeKeyAlpha()

        'Main keys
        Dim i As Integer = 0
        For y As Integer = 0 To 2
            For x As Integer = 0 To 9
                ' Skips x = 0 only on rows 1 and 2; i is not advanced for skipped cells, which
                ' keeps the character indices contiguous.
                If Not (y = 0 Or x > 0) Then
                    Continue For
                End If
                With m_rectKeyAlpha(i)
                    .X = x * m_btn_width
                    .Y = m_body_top + y * m_btn_height
                    .Width = m_btn_width
                    .Height = m_btn_height
                End With
                i += 1
            Next
        Next
        'Left Shift
        With m_rectKeyAlpha(28)
            .X = 0
            .Y = m_body_top + m_btn_height
            .Width = m_btn_width
            .Height = m_btn_height * 2
        End With
        'Action Buttons
        For x As Integer = 29 To 33
            With m_rectKeyAlpha(x)
                ' Five double-width keys fill the action bar: 29 at x 0, 30 at 2, 31 at 4, 32 at 6
                ' and 33 at 8 button widths.
                .X = (x - 29) * (m_btn_width * 2)
                .Y = m_actionBar_Top
                .Width = m_btn_width * 2
                .Height = m_btn_height
            End With
        Next
        'Top Right
        For x As Integer = 34 To 36
            With m_rectKeyAlpha(x)
                ' Keys 34, 35 and 36 take the last three columns of the first row, e.g. x = 336,
                ' 384 and 432 for 48-pixel buttons on a 480-pixel screen.
                .X = m_ScreenWidth - (m_btn_width * 3) + ((x - 34) * m_btn_width)
                .Y = 0
                .Width = m_btn_width
                .Height = m_btn_height
            End With
        Next

        'Update Characters

        'Lowercase QWERTY
        m_textKeyAlpha(0, 0) = "q"
        m_textKeyAlpha(0, 1) = "w"
        m_textKeyAlpha(0, 2) = "e"
        m_textKeyAlpha(0, 3) = "r"
        m_textKeyAlpha(0, 4) = "t"
        m_textKeyAlpha(0, 5) = "y"
        m_textKeyAlpha(0, 6) = "u"
        m_textKeyAlpha(0, 7) = "i"
        m_textKeyAlpha(0, 8) = "o"
        m_textKeyAlpha(0, 9) = "p"
        m_textKeyAlpha(0, 10) = "a"
        m_textKeyAlpha(0, 11) = "s"
        m_textKeyAlpha(0, 12) = "d"
        m_textKeyAlpha(0, 13) = "f"
        m_textKeyAlpha(0, 14) = "g"
        m_textKeyAlpha(0, 15) = "h"
        m_textKeyAlpha(0, 16) = "j"
        m_textKeyAlpha(0, 17) = "k"
        m_textKeyAlpha(0, 18) = "l"
        m_textKeyAlpha(0, 19) = "z"
        m_textKeyAlpha(0, 20) = "x"
        m_textKeyAlpha(0, 21) = "c"
        m_textKeyAlpha(0, 22) = "v"
        m_textKeyAlpha(0, 23) = "b"
        m_textKeyAlpha(0, 24) = "n"
        m_textKeyAlpha(0, 25) = "m"
        ' The last two keys of row three hold punctuation, so the letter layers carry all 26
        ' letters on keys 0-25.
        m_textKeyAlpha(0, 26) = "."
        m_textKeyAlpha(0, 27) = "?"

        'Shift mode: Uppercase QWERTY
        m_textKeyAlpha(1, 0) = "Q"
        m_textKeyAlpha(1, 1) = "W"
        m_textKeyAlpha(1, 2) = "E"
        m_textKeyAlpha(1, 3) = "R"
        m_textKeyAlpha(1, 4) = "T"
        m_textKeyAlpha(1, 5) = "Y"
        m_textKeyAlpha(1, 6) = "U"
        m_textKeyAlpha(1, 7) = "I"
        m_textKeyAlpha(1, 8) = "O"
        m_textKeyAlpha(1, 9) = "P"
        m_textKeyAlpha(1, 10) = "A"
        m_textKeyAlpha(1, 11) = "S"
        m_textKeyAlpha(1, 12) = "D"
        m_textKeyAlpha(1, 13) = "F"
        m_textKeyAlpha(1, 14) = "G"
        m_textKeyAlpha(1, 15) = "H"
        m_textKeyAlpha(1, 16) = "J"
        m_textKeyAlpha(1, 17) = "K"
        m_textKeyAlpha(1, 18) = "L"
        m_textKeyAlpha(1, 19) = "Z"
        m_textKeyAlpha(1, 20) = "X"
        m_textKeyAlpha(1, 21) = "C"
        m_textKeyAlpha(1, 22) = "V"
        m_textKeyAlpha(1, 23) = "B"
        m_textKeyAlpha(1, 24) = "N"
        m_textKeyAlpha(1, 25) = "M"
        m_textKeyAlpha(1, 26) = "."
        m_textKeyAlpha(1, 27) = "?"

        'Extended mode: Lower QWERTY Extended
        m_textKeyAlpha(2, 0) = "à"
        m_textKeyAlpha(2, 1) = "á"
        m_textKeyAlpha(2, 2) = "â"
        m_textKeyAlpha(2, 3) = "ã"
        m_textKeyAlpha(2, 4) = "ä"
        m_textKeyAlpha(2, 5) = "å"
        m_textKeyAlpha(2, 6) = "æ"
        m_textKeyAlpha(2, 7) = "ç"
        m_textKeyAlpha(2, 8) = "è"
        m_textKeyAlpha(2, 9) = "é"
        m_textKeyAlpha(2, 10) = "ê"
        m_textKeyAlpha(2, 11) = "ë"
        m_textKeyAlpha(2, 12) = "ì"
        m_textKeyAlpha(2, 13) = "í"
        m_textKeyAlpha(2, 14) = "î"
        m_textKeyAlpha(2, 15) = "ï"
        m_textKeyAlpha(2, 16) = "ñ"
        m_textKeyAlpha(2, 17) = "ò"
        m_textKeyAlpha(2, 18) = "ó"
        m_textKeyAlpha(2, 19) = "ô"
        m_textKeyAlpha(2, 20) = "õ"
        m_textKeyAlpha(2, 21) = "ö"
        m_textKeyAlpha(2, 22) = "ù"
        m_textKeyAlpha(2, 23) = "ú"
        m_textKeyAlpha(2, 24) = "û"
        m_textKeyAlpha(2, 25) = "ü"
        m_textKeyAlpha(2, 26) = "ý"
        m_textKeyAlpha(2, 27) = "ÿ"

        'Extended+Shift mode: Upper QWERTY Extended
        m_textKeyAlpha(3, 0) = "À"
        m_textKeyAlpha(3, 1) = "Á"
        m_textKeyAlpha(3, 2) = "Â"
        m_textKeyAlpha(3, 3) = "Ã"
        m_textKeyAlpha(3, 4) = "Ä"
        m_textKeyAlpha(3, 5) = "Å"
        m_textKeyAlpha(3, 6) = "Æ"
        m_textKeyAlpha(3, 7) = "Ç"
        m_textKeyAlpha(3, 8) = "È"
        m_textKeyAlpha(3, 9) = "É"
        m_textKeyAlpha(3, 10) = "Ê"
        m_textKeyAlpha(3, 11) = "Ë"
        m_textKeyAlpha(3, 12) = "Ì"
        m_textKeyAlpha(3, 13) = "Í"
        m_textKeyAlpha(3, 14) = "Î"
        m_textKeyAlpha(3, 15) = "Ï"
        m_textKeyAlpha(3, 16) = "Ñ"
        m_textKeyAlpha(3, 17) = "Ò"
        m_textKeyAlpha(3, 18) = "Ó"
        m_textKeyAlpha(3, 19) = "Ô"
        m_textKeyAlpha(3, 20) = "Õ"
        m_textKeyAlpha(3, 21) = "Ö"
        m_textKeyAlpha(3, 22) = "Ù"
        m_textKeyAlpha(3, 23) = "Ú"
        m_textKeyAlpha(3, 24) = "Û"
        m_textKeyAlpha(3, 25) = "Ü"
        m_textKeyAlpha(3, 26) = "Ý"
        m_textKeyAlpha(3, 27) = "ÿ"

        'Symbol mode: Lower Symbols
        m_textKeyAlpha(4, 0) = "1"
        m_textKeyAlpha(4, 1) = "2"
        m_textKeyAlpha(4, 2) = "3"
        m_textKeyAlpha(4, 3) = "4"
        m_textKeyAlpha(4, 4) = "5"
        m_textKeyAlpha(4, 5) = "6"
        m_textKeyAlpha(4, 6) = "7"
        m_textKeyAlpha(4, 7) = "8"
        m_textKeyAlpha(4, 8) = "9"
        m_textKeyAlpha(4, 9) = "0"
        m_textKeyAlpha(4, 10) = "+"
        m_textKeyAlpha(4, 11) = "-"
        m_textKeyAlpha(4, 12) = "*"
        m_textKeyAlpha(4, 13) = "/"
        m_textKeyAlpha(4, 14) = "\"
        m_textKeyAlpha(4, 15) = "="
        m_textKeyAlpha(4, 16) = "%"
        m_textKeyAlpha(4, 17) = "&"
        m_textKeyAlpha(4, 18) = "@"
        m_textKeyAlpha(4, 19) = "$"
        m_textKeyAlpha(4, 20) = ":"
        m_textKeyAlpha(4, 21) = ";"
        m_textKeyAlpha(4, 22) = """"
        m_textKeyAlpha(4, 23) = "'"
        m_textKeyAlpha(4, 24) = ","
        m_textKeyAlpha(4, 25) = "!"
        ' Every layer except the two extended ones ends with '.' and '?' on keys 26 and 27.
        m_textKeyAlpha(4, 26) = "."
        m_textKeyAlpha(4, 27) = "?"

        'Symbol+Shift mode: Upper Symbols
        m_textKeyAlpha(5, 0) = "1"
        m_textKeyAlpha(5, 1) = "2"
        m_textKeyAlpha(5, 2) = "3"
        m_textKeyAlpha(5, 3) = "4"
        m_textKeyAlpha(5, 4) = "5"
        m_textKeyAlpha(5, 5) = "6"
        m_textKeyAlpha(5, 6) = "7"
        m_textKeyAlpha(5, 7) = "8"
        m_textKeyAlpha(5, 8) = "9"
        m_textKeyAlpha(5, 9) = "0"
        ' The shifted symbol layer keeps the digits on the first row and changes most characters
        ' on the two lower rows.
        m_textKeyAlpha(5, 10) = "~"
        m_textKeyAlpha(5, 11) = "_"
        m_textKeyAlpha(5, 12) = "^"
        m_textKeyAlpha(5, 13) = "|"
        m_textKeyAlpha(5, 14) = "#"
        m_textKeyAlpha(5, 15) = "("
        m_textKeyAlpha(5, 16) = ")"
        m_textKeyAlpha(5, 17) = "&"
        m_textKeyAlpha(5, 18) = "@"
        m_textKeyAlpha(5, 19) = "<"
        m_textKeyAlpha(5, 20) = ">"
        m_textKeyAlpha(5, 21) = "{"
        m_textKeyAlpha(5, 22) = "}"
        m_textKeyAlpha(5, 23) = "["
        m_textKeyAlpha(5, 24) = "]"
        m_textKeyAlpha(5, 25) = "!"
        m_textKeyAlpha(5, 26) = "."
        m_textKeyAlpha(5, 27) = "?"
    End Sub

#End Region

#Region " Paint Methods "

    ''' <summary>
    ''' Left empty so the background is never erased separately; OnPaint covers the whole client
    ''' area with the buffer, which avoids a flash of background between the two steps.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
    End Sub

    ''' <summary>
    ''' Rebuilds the off-screen buffer only when the mode has changed since the last rebuild, or on
    ''' every paint in date/time mode, then copies the whole buffer to the screen. Between rebuilds
    ''' the buffer keeps whatever was drawn into it directly, such as live signature strokes.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        If Me.m_isChangingOrientation Then
            e.Graphics.Clear(Color.Black)

        Else
            ' Date/time mode rebuilds on every paint whether or not the mode changed.
            If m_currentMode <> m_prevMode Or m_currentMode = ModeEnum.MODE_DATETIME Then

                m_prevMode = m_currentMode

                ' Captions are looked up again on every rebuild, so they reflect the culture
                ' active at that paint.
                m_strCancel = CultureManager.GetString("System.Cancel")
                m_strOK = CultureManager.GetString("System.OK")
                Me.LoadDateFormats()


                ' A rebuild wipes the signature box, so it is marked dirty for DrawSignature and
                ' DrawOverlaySignature.
                m_sig_isBufferDirty = True
                m_gxBuffer.Clear(Me.BackColor)
                m_gxBuffer.DrawString(m_strLabel, m_fontLabel, m_brushLabel, m_rectLabel.Left, m_rectLabel.Top)

                ' The text box is shown and given its standard width here; date/time and signature
                ' modes then widen or hide it.
                m_textBox.Visible = True
                With m_textBox
                    .Bounds = New Rectangle(5 * s_scaleFactor, m_btn_height \ 2, Me.m_ScreenWidth - Me.m_btn_width * 3 - 10 * s_scaleFactor, m_btn_height \ 2)
                End With

                Select Case Me.m_currentMode
                    Case ModeEnum.MODE_NUMERIC
                        Me.DrawBufferNumeric()
                    Case ModeEnum.MODE_DATETIME
                        m_strNow = CultureManager.GetString("System.Now")
                        m_strYear = CultureManager.GetString("System.Year")
                        m_strMonth = CultureManager.GetString("System.Month")
                        m_strDay = CultureManager.GetString("System.Day")
                        m_strHour = CultureManager.GetString("System.Hour")
                        m_strMinute = CultureManager.GetString("System.Minute")

                        Me.DrawBufferDate()


                        With m_textBox
                            ' Date/time has a single top-right key, so the text box extends to one
                            ' button width from the right edge.
                            .Bounds = New Rectangle(5 * s_scaleFactor, m_btn_height \ 2, Me.m_ScreenWidth - Me.m_btn_width - 10 * s_scaleFactor, m_btn_height \ 2)
                        End With
                    Case ModeEnum.MODE_SIGNATURE
                        ' Signature mode has no text entry; the box and then the stored or
                        ' placeholder content are drawn straight into the buffer.
                        m_textBox.Visible = False
                        m_strClear = CultureManager.GetString("System.Clear")
                        Me.DrawBufferSignature()
                        Me.DrawSignature()
                    Case Else
                        DrawBufferAlpha()
                End Select
            End If

            ' Right after a rebuild the dirty flag is already clear, so this redraws only when
            ' something marked the signature dirty since, such as the Clear key.
            If Me.m_currentMode = ModeEnum.MODE_SIGNATURE Then
                Me.DrawOverlaySignature()
            End If

            e.Graphics.DrawImage(m_bmpBuffer, 0, 0)
        End If
    End Sub

    ''' <summary>
    ''' Repaints the signature box only when dirty, so strokes that OnMouseMove drew into the buffer
    ''' survive ordinary repaints.
    ''' </summary>
    Private Sub DrawOverlaySignature()
        If Not Me.m_sig_isBufferDirty Then Exit Sub

        Me.DrawSignature()
    End Sub

    ''' <summary>
    ''' Draws the action keys and the white rounded frame behind the signature box. Only key 2 (OK)
    ''' is drawn for read-only pads; Cancel and Clear appear only for ShowSignature.
    ''' </summary>
    Private Sub DrawBufferSignature()
        'Main keys
        For i As Integer = 0 To 2
            If i = 2 Or Me.Args.SipType = SipType.ShowSignature Then
                m_gxBuffer.DrawImage(m_bmpKeyAction, m_rectKeySignature(i), New Rectangle(0, 0, m_bmpKeyAction.Width, m_bmpKeyAction.Height), GraphicsUnit.Pixel)
            End If
        Next


        'Action Buttons
        NorlanorDraw.DrawStringAligned(m_strOK, m_fontAlphaAction, m_brushKeyAlphaAction, Alignment.MidCenter, m_rectKeySignature(2), m_gxBuffer)
        If Me.Args.SipType = SipType.ShowSignature Then
            NorlanorDraw.DrawStringAligned(m_strCancel, m_fontAlphaAction, m_brushKeyAlphaAction, Alignment.MidCenter, m_rectKeySignature(0), m_gxBuffer)
            NorlanorDraw.DrawStringAligned(m_strClear, m_fontAlphaAction, m_brushKeyAlphaAction, Alignment.MidCenter, m_rectKeySignature(1), m_gxBuffer)
        End If

        'Draw signature box
        Using boxBrush As New SolidBrush(Color.White)
            ' The frame reaches 10 pixels beyond the box on every side; DrawSignature then fills
            ' the box itself in silver, leaving a white border.
            NorlanorDraw.FillRoundedRectangle(m_gxBuffer, boxBrush, New Rectangle(Me.m_rectSignature.X - 10, Me.m_rectSignature.Y - 10, Me.m_rectSignature.Width + 20, Me.m_rectSignature.Height + 20), 7)
        End Using

    End Sub

    ''' <summary>
    ''' Clears the box to silver, then renders a stored signature if m_signatureData has more than
    ''' five characters, or the placeholder text if no points have been captured. Points captured in
    ''' this session are not redrawn, so calling it removes live strokes from the buffer.
    ''' </summary>
    Private Sub DrawSignature()

        Dim b As SolidBrush = New SolidBrush(Color.Silver)


        Dim strText As String
        m_gxBuffer.FillRectangle(b, Me.m_rectSignature)
        b.Color = Color.Black

        If Not String.IsNullOrEmpty(Me.m_signatureData) AndAlso Me.m_signatureData.Length > 5 Then
            ' The stored signature is rendered from the box's top-left corner in the stroke pen's
            ' color.
            Norlanor.Util.SignatureUtil.Render(m_gxBuffer, Me.m_rectSignature.X, Me.m_rectSignature.Y, 1, Norlanor.NorlanorCore.Instance.EnvironmentManager.ScreenScaleFactor, 3, Me.m_penSig.Color, Me.m_signatureData)
        ElseIf Me.m_sig_currentMove < 1 Then

            ' The placeholder depends on the SIP type: a read-only pad states that nothing was
            ' signed.
            If Me.Args.SipType <> SipType.ShowSignatureReadOnly Then
                strText = "Sign Here"
            Else
                strText = "No Signature"
            End If
            ' Drawn twice, first in light gray offset by 2 pixels and then in dark gray on top,
            ' which gives the caption a shadow.
            b.Color = Color.FromArgb(160, 160, 160)
            NorlanorDraw.DrawStringAligned(strText, m_fontLabel, b, Alignment.MidCenter, New Rectangle(Me.m_rectSignature.X + 2, Me.m_rectSignature.Y + 2, Me.m_rectSignature.Width, Me.m_rectSignature.Height), Me.m_gxBuffer)
            b.Color = Color.FromArgb(64, 64, 64)
            NorlanorDraw.DrawStringAligned(strText, m_fontLabel, b, Alignment.MidCenter, Me.m_rectSignature, Me.m_gxBuffer)

        End If

        b.Dispose()
        Me.m_sig_isBufferDirty = False
    End Sub

    ''' <summary>
    ''' Serializes the captured points into m_signatureData: a flip digit ('1' or '0'), the box
    ''' width and height, then X and Y for each point, each number passed to Base36Util.Encode with
    ''' 2 as its second argument. Width and height are divided by the scale and zoom factors just as
    ''' the points were when captured, so all values share one unscaled coordinate space.
    ''' </summary>
    Private Sub EncodeSigData()
        Dim sb As StringBuilder = New StringBuilder()

        Me.m_signatureData = ""

        If Me.m_sig_isImageFlipped Then
            sb.Append("1")
        Else
            sb.Append("0")
        End If

        ' We scale down the form height and width before encoding them
        sb.Append(Base36Util.Encode(CLng((m_rectSignature.Width \ Me.s_scaleFactor) \ m_sig_zoomFactor), 2))
        sb.Append(Base36Util.Encode(CLng((m_rectSignature.Height \ Me.s_scaleFactor) \ m_sig_zoomFactor), 2))
        Dim i As Integer
        ' Only the first m_sig_currentMove slots are written; values left in the arrays beyond
        ' that count are ignored.
        For i = 0 To Me.m_sig_currentMove - 1
            sb.Append(Base36Util.Encode(Me.m_sig_ayX(i), 2))
            sb.Append(Base36Util.Encode(Me.m_sig_ayY(i), 2))
        Next i

        Me.m_signatureData = sb.ToString()

    End Sub

    ''' <summary>
    ''' Draws the alpha keyboard for the active layer: 28 character keys labelled from
    ''' m_textKeyAlpha, the shift key, the five bottom keys with their captions, and the three
    ''' top-right keys.
    ''' </summary>
    Private Sub DrawBufferAlpha()
        'Main keys
        For i As Integer = 0 To 27
            m_gxBuffer.DrawImage(m_bmpKeyAlpha, m_rectKeyAlpha(i), New Rectangle(0, 0, m_bmpKeyAlpha.Width, m_bmpKeyAlpha.Height), GraphicsUnit.Pixel)
            ' m_currentMode is used directly as the first index, which is valid only for the six
            ' alpha modes, 0 to 5.
            NorlanorDraw.DrawStringAligned(m_textKeyAlpha(m_currentMode, i), m_fontAlpha, m_brushKeyAlpha, Alignment.MidCenter, m_rectKeyAlpha(i), m_gxBuffer)

        Next
        'Left Shift
        m_gxBuffer.DrawImage(m_bmpKeyShift, m_rectKeyAlpha(28), New Rectangle(0, 0, m_bmpKeyShift.Width, m_bmpKeyShift.Height), GraphicsUnit.Pixel)
        'Action Buttons
        For i As Integer = 29 To 33
            ' Key 31 is the space bar and uses the space bitmap; the other bottom keys use the
            ' action bitmap.
            If i = 31 Then
                m_gxBuffer.DrawImage(m_bmpKeySpace, m_rectKeyAlpha(i), New Rectangle(0, 0, m_bmpKeySpace.Width, m_bmpKeySpace.Height), GraphicsUnit.Pixel)
            Else
                m_gxBuffer.DrawImage(m_bmpKeyAction, m_rectKeyAlpha(i), New Rectangle(0, 0, m_bmpKeyAction.Width, m_bmpKeyAction.Height), GraphicsUnit.Pixel)
            End If
        Next
        NorlanorDraw.DrawStringAligned(m_strCancel, m_fontAlphaAction, m_brushKeyAlphaAction, Alignment.MidCenter, m_rectKeyAlpha(29), m_gxBuffer)
        NorlanorDraw.DrawStringAligned("", m_fontAlphaAction, m_brushKeyAlphaAction, Alignment.MidCenter, m_rectKeyAlpha(31), m_gxBuffer)
        NorlanorDraw.DrawStringAligned(m_strOK, m_fontAlphaAction, m_brushKeyAlphaAction, Alignment.MidCenter, m_rectKeyAlpha(33), m_gxBuffer)

        'Mode switch keys
        Dim str1 As String = String.Empty
        Dim str2 As String = String.Empty

        ' Each toggle's caption names a layer it switches to: the symbol key shows "abc" while
        ' symbols are shown, and the extended key shows "abc" while extended letters are shown.
        Select Case Me.m_currentMode
            Case ModeEnum.MODE_ALPHA, ModeEnum.MODE_ALPHA_CAPS
                str1 = "àêü"
                str2 = "123"
            Case ModeEnum.MODE_ALPHA_EXTENDED, ModeEnum.MODE_ALPHA_EXTENDED_CAPS
                str1 = "abc"
                str2 = "123"
            Case ModeEnum.MODE_ALPHA_SYMBOL, ModeEnum.MODE_ALPHA_SYMBOL_CAPS
                str1 = "àêü"
                str2 = "abc"
        End Select
        NorlanorDraw.DrawStringAligned(str1, m_fontAlphaAction, m_brushKeyAlphaAction, Alignment.MidCenter, m_rectKeyAlpha(30), m_gxBuffer)
        NorlanorDraw.DrawStringAligned(str2, m_fontAlphaAction, m_brushKeyAlphaAction, Alignment.MidCenter, m_rectKeyAlpha(32), m_gxBuffer)
        'Left Arrow
        m_gxBuffer.DrawImage(m_bmpKeyLeft, m_rectKeyAlpha(34), New Rectangle(0, 0, m_bmpKeyLeft.Width, m_bmpKeyLeft.Height), GraphicsUnit.Pixel)
        'Right Arrow
        m_gxBuffer.DrawImage(m_bmpKeyRight, m_rectKeyAlpha(35), New Rectangle(0, 0, m_bmpKeyRight.Width, m_bmpKeyRight.Height), GraphicsUnit.Pixel)
        'Back
        m_gxBuffer.DrawImage(m_bmpKeyBack, m_rectKeyAlpha(36), New Rectangle(0, 0, m_bmpKeyBack.Width, m_bmpKeyBack.Height), GraphicsUnit.Pixel)
    End Sub

    ''' <summary>
    ''' Character keys are two buttons wide, so they use the space bitmap; Cancel and OK use the
    ''' action bitmap.
    ''' </summary>
    Private Sub DrawBufferNumeric()

        'Main keys
        For i As Integer = 0 To 11
            m_gxBuffer.DrawImage(m_bmpKeySpace, m_rectKeyNumeric(i), New Rectangle(0, 0, m_bmpKeySpace.Width, m_bmpKeySpace.Height), GraphicsUnit.Pixel)
            NorlanorDraw.DrawStringAligned(m_textKeyNumeric(i), m_fontAlpha, m_brushKeyAlpha, Alignment.MidCenter, m_rectKeyNumeric(i), m_gxBuffer)
        Next
        'Action Buttons
        For i As Integer = 12 To 13
            m_gxBuffer.DrawImage(m_bmpKeyAction, m_rectKeyNumeric(i), New Rectangle(0, 0, m_bmpKeyAction.Width, m_bmpKeyAction.Height), GraphicsUnit.Pixel)
        Next
        NorlanorDraw.DrawStringAligned(m_strCancel, m_fontAlphaAction, m_brushKeyAlphaAction, Alignment.MidCenter, m_rectKeyNumeric(12), m_gxBuffer)
        NorlanorDraw.DrawStringAligned(m_strOK, m_fontAlphaAction, m_brushKeyAlphaAction, Alignment.MidCenter, m_rectKeyNumeric(13), m_gxBuffer)

        'Left Arrow
        m_gxBuffer.DrawImage(m_bmpKeyLeft, m_rectKeyNumeric(14), New Rectangle(0, 0, m_bmpKeyLeft.Width, m_bmpKeyLeft.Height), GraphicsUnit.Pixel)
        'Right Arrow
        m_gxBuffer.DrawImage(m_bmpKeyRight, m_rectKeyNumeric(15), New Rectangle(0, 0, m_bmpKeyRight.Width, m_bmpKeyRight.Height), GraphicsUnit.Pixel)
        'Back
        m_gxBuffer.DrawImage(m_bmpKeyBack, m_rectKeyNumeric(16), New Rectangle(0, 0, m_bmpKeyBack.Width, m_bmpKeyBack.Height), GraphicsUnit.Pixel)
    End Sub

    ''' <summary>
    ''' Draws only the spinner keys in the index range for Args.Mask (0-5 for dates, 6-9 for times,
    ''' 0-9 for both), the same ranges FindSelectedKeyIndex tests, then the fixed keys and the
    ''' captions.
    ''' </summary>
    Private Sub DrawBufferDate()
        Dim indStart As Integer = 0
        Dim indEnd As Integer = 0
        Select Case Me.Args.Mask
            Case EditMask.Dates
                indStart = 0
                indEnd = 5
            Case EditMask.Times
                indStart = 6
                indEnd = 9
            Case EditMask.DateTimes
                indStart = 0
                indEnd = 9
        End Select
        'Up and down arrows
        For i As Integer = indStart To indEnd
            m_gxBuffer.DrawImage(m_bmpKeySpace, m_rectKeyDate(i), New Rectangle(0, 0, m_bmpKeySpace.Width, m_bmpKeySpace.Height), GraphicsUnit.Pixel)
            NorlanorDraw.DrawStringAligned(m_textKeyDate(i), m_fontDateAdjust, m_brushKeyAlpha, Alignment.MidCenter, m_rectKeyDate(i), m_gxBuffer)

        Next

        'Action Buttons
        For i As Integer = 10 To 12
            m_gxBuffer.DrawImage(m_bmpKeyAction, m_rectKeyDate(i), New Rectangle(0, 0, m_bmpKeyAction.Width, m_bmpKeyAction.Height), GraphicsUnit.Pixel)
        Next

        NorlanorDraw.DrawStringAligned(m_strCancel, m_fontAlphaAction, m_brushKeyAlphaAction, Alignment.MidCenter, m_rectKeyDate(10), m_gxBuffer)
        NorlanorDraw.DrawStringAligned(m_strNow, m_fontAlphaAction, m_brushKeyAlphaAction, Alignment.MidCenter, m_rectKeyDate(11), m_gxBuffer)
        NorlanorDraw.DrawStringAligned(m_strOK, m_fontAlphaAction, m_brushKeyAlphaAction, Alignment.MidCenter, m_rectKeyDate(12), m_gxBuffer)

        'Back
        m_gxBuffer.DrawImage(m_bmpKeyBack, m_rectKeyDate(13), New Rectangle(0, 0, m_bmpKeyBack.Width, m_bmpKeyBack.Height), GraphicsUnit.Pixel)

        'Text 
        If Me.Args.Mask = EditMask.Dates Or Me.Args.Mask = EditMask.DateTimes Then
            NorlanorDraw.DrawStringAligned(m_strYear, m_fontLabel, m_brushLabel, Alignment.MidCenter, m_rectTextDate(0), m_gxBuffer)
            NorlanorDraw.DrawStringAligned(m_strMonth, m_fontLabel, m_brushLabel, Alignment.MidCenter, m_rectTextDate(1), m_gxBuffer)
            NorlanorDraw.DrawStringAligned(m_strDay, m_fontLabel, m_brushLabel, Alignment.MidCenter, m_rectTextDate(2), m_gxBuffer)
        End If
        If Me.Args.Mask = EditMask.Times Or Me.Args.Mask = EditMask.DateTimes Then
            NorlanorDraw.DrawStringAligned(m_strHour, m_fontLabel, m_brushLabel, Alignment.MidCenter, m_rectTextDate(3), m_gxBuffer)
            NorlanorDraw.DrawStringAligned(m_strMinute, m_fontLabel, m_brushLabel, Alignment.MidCenter, m_rectTextDate(4), m_gxBuffer)
        End If
    End Sub

#End Region

#Region " Mouse Event handlers "

    ''' <summary>
    ''' Records the pressed key and starts per-mode press feedback: auto-repeat for date spinners,
    ''' point capture in the signature box, or the enlarged overlay for character keys. The key's
    ''' action itself runs in OnMouseUp, and only if the release is over the same key.
    ''' </summary>
    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        ' Focus moves to the form unless the text box already has it.
        If Not Me.m_textBox.Focused Then
            Me.Focus()
        End If

        Me.m_selectedKeyIndex = Me.FindSelectedKeyIndex(e.X, e.Y)
        ' maxValue is the last index that gets an overlay: 11 in numeric mode, 27 in alpha modes,
        ' none in signature mode.
        Dim maxValue As Integer
        If Me.m_currentMode = ModeEnum.MODE_NUMERIC Then
            maxValue = 11
        ElseIf Me.m_currentMode = ModeEnum.MODE_SIGNATURE Then
            maxValue = -1 'do nothing for signature
        Else
            maxValue = 27
        End If

        If Me.m_currentMode = ModeEnum.MODE_DATETIME Then
            ' A press outside any key (-1) and the action keys 10 to 13 do not auto-repeat.
            If Me.m_selectedKeyIndex < 0 OrElse Me.m_selectedKeyIndex >= 10 Then
                Exit Sub
            End If
            ' Interval values are DateInterval members as integers (Year 0, Month 2, Day 4, Hour
            ' 7, Minute 8); even keys step +1 and odd keys -1, matching OnDateKeyClick.
            Select Case Me.m_selectedKeyIndex
                Case 0
                    Me.m_mouseHoldInterval = 0
                    Me.m_mouseHoldIncrement = 1
                Case 1
                    Me.m_mouseHoldInterval = 0
                    Me.m_mouseHoldIncrement = -1
                Case 2
                    Me.m_mouseHoldInterval = 2
                    Me.m_mouseHoldIncrement = 1
                Case 3
                    Me.m_mouseHoldInterval = 2
                    Me.m_mouseHoldIncrement = -1
                Case 4
                    Me.m_mouseHoldInterval = 4
                    Me.m_mouseHoldIncrement = 1
                Case 5
                    Me.m_mouseHoldInterval = 4
                    Me.m_mouseHoldIncrement = -1
                Case 6
                    Me.m_mouseHoldInterval = 7
                    Me.m_mouseHoldIncrement = 1
                Case 7
                    Me.m_mouseHoldInterval = 7
                    Me.m_mouseHoldIncrement = -1
                Case 8
                    Me.m_mouseHoldInterval = 8
                    Me.m_mouseHoldIncrement = 1
                Case 9
                    Me.m_mouseHoldInterval = 8
                    Me.m_mouseHoldIncrement = -1
            End Select
            ' The first tick comes after 700 ms; a quick tap is released before that and gets only
            ' the single step OnDateKeyClick applies on mouse up.
            Me.m_tmrMouseHold.Enabled = True
        ElseIf Me.m_currentMode = ModeEnum.MODE_SIGNATURE Then
            ' Capture needs capture turned on, room for another point and a press inside the box;
            ' otherwise nothing is recorded, though a signature key under the press still acts on
            ' mouse up.
            If Not Me.m_sig_isCaptureOn OrElse Me.m_sig_currentMove >= Me.m_sig_maxPoints OrElse Not Me.m_rectSignature.Contains(e.X, e.Y) Then
                Exit Sub
            End If
            Me.m_sig_IsMouseDown = True
            ' Coordinates are kept relative to the box's top-left corner.
            Me.m_sig_oldX = e.X - Me.m_rectSignature.X
            Me.m_sig_oldY = e.Y - Me.m_rectSignature.Y

            Me.m_sig_ayX(Me.m_sig_currentMove) = Me.m_sig_oldX \ Me.s_scaleFactor \ Me.m_sig_zoomFactor
            ' Adding 600 to Y here, which OnMouseMove does not do, distinguishes the first point
            ' of a press from the points that follow it.
            Me.m_sig_ayY(Me.m_sig_currentMove) = Me.m_sig_oldY \ Me.s_scaleFactor \ Me.m_sig_zoomFactor + 600
            Me.m_sig_currentMove += 1

            ' Only the first point of a session redraws the box, which erases the placeholder
            ' text; DrawSignature skips the placeholder because m_sig_currentMove is now 1.
            If Me.m_sig_currentMove <> 1 Then
                Exit Sub
            End If
            Me.DrawSignature()

        ElseIf Me.m_selectedKeyIndex < 0 OrElse Me.m_selectedKeyIndex > maxValue Then
            Exit Sub
        Else
            Dim kw As Integer, kh As Integer, kx As Integer, ky As Integer
            ' The overlay is 64x64 pixels times the scale factor, centered horizontally on the key
            ' and overlapping its top edge by 2 pixels.
            kw = 64 * s_scaleFactor
            kh = 64 * s_scaleFactor

            If Me.m_currentMode = ModeEnum.MODE_NUMERIC Then
                'Position above highlighted key
                ky = Me.m_rectKeyNumeric(Me.m_selectedKeyIndex).Y - kh + 2
                ' For a 96-wide key at x 12 with a 64-pixel overlay: 12 + (96 - 64) \ 2 = 28.
                kx = Me.m_rectKeyNumeric(Me.m_selectedKeyIndex).X + (Me.m_rectKeyNumeric(Me.m_selectedKeyIndex).Width - kw) \ 2
                Me.m_selectedKeyOverlay.Text = Me.m_textKeyNumeric(Me.m_selectedKeyIndex)

            Else
                'Position above highlighted key
                ky = Me.m_rectKeyAlpha(Me.m_selectedKeyIndex).Y - kh + 2
                kx = Me.m_rectKeyAlpha(Me.m_selectedKeyIndex).X + (Me.m_rectKeyAlpha(Me.m_selectedKeyIndex).Width - kw) \ 2
                Me.m_selectedKeyOverlay.Text = Me.m_textKeyAlpha(Me.m_currentMode, Me.m_selectedKeyIndex)
            End If

            ' Clamping keeps the overlay on screen for keys at the left and right edges and on the
            ' top row.
            If kx < 0 Then
                kx = 0
            End If
            If kx > Me.m_ScreenWidth - kw Then
                kx = Me.m_ScreenWidth - kw
            End If

            If ky < 0 Then
                ky = 0
            End If


            Me.m_selectedKeyOverlay.Bounds = New Rectangle(kx, ky, kw, kh)
            Me.m_selectedKeyOverlay.Visible = True


        End If

    End Sub

    ''' <summary>
    ''' In signature mode, extends the stroke while the pointer stays inside the box: draws a line
    ''' from the previous point into the buffer, stores the new point, and invalidates only the box.
    ''' Leaving the box ends the stroke until the next press.
    ''' </summary>
    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)

        Select Case Me.m_currentMode
            Case ModeEnum.MODE_SIGNATURE
                If Not Me.m_sig_isCaptureOn OrElse Not Me.m_sig_IsMouseDown Then
                    'do nothing
                ElseIf Not Me.m_rectSignature.Contains(e.X, e.Y) Then
                    Me.m_sig_IsMouseDown = False
                ElseIf Me.m_sig_currentMove >= Me.m_sig_maxPoints Then
                    'do nothing
                Else
                    ' The line goes into the buffer, not the screen, so it lasts until the next
                    ' rebuild or DrawSignature call; the invalidate below makes OnPaint copy it
                    ' out.
                    Me.m_gxBuffer.DrawLine(Me.m_penSig, Me.m_sig_oldX + Me.m_rectSignature.X, Me.m_sig_oldY + Me.m_rectSignature.Y, e.X, e.Y)

                    Me.m_sig_oldX = e.X - Me.m_rectSignature.X
                    Me.m_sig_oldY = e.Y - Me.m_rectSignature.Y

                    Me.m_sig_ayX(Me.m_sig_currentMove) = Me.m_sig_oldX \ Me.s_scaleFactor \ Me.m_sig_zoomFactor
                    Me.m_sig_ayY(Me.m_sig_currentMove) = Me.m_sig_oldY \ Me.s_scaleFactor \ Me.m_sig_zoomFactor
                    Me.m_sig_currentMove += 1
                    Me.Invalidate(Me.m_rectSignature)
                End If
        End Select


        ' Sliding off the pressed key cancels the press: the overlay is hidden and auto-repeat is
        ' stopped and reset to 700 ms, so OnMouseUp has no key to act on.
        If Me.m_selectedKeyIndex <> Me.FindSelectedKeyIndex(e.X, e.Y) AndAlso Me.m_selectedKeyIndex >= 0 Then
            Me.m_selectedKeyIndex = -1
            Me.m_selectedKeyOverlay.Visible = False
            Me.m_tmrMouseHold.Enabled = False
            Me.m_tmrMouseHold.Interval = 700
            Me.Invalidate()
        End If

    End Sub

    ''' <summary>
    ''' Always stops auto-repeat and ends any signature stroke, then dispatches a click only if a
    ''' key was pressed and the release is over that same key.
    ''' </summary>
    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
        Me.m_tmrMouseHold.Enabled = False
        Me.m_tmrMouseHold.Interval = 700
        Me.m_sig_IsMouseDown = False

        ' A release over a different key, or after OnMouseMove cancelled the press, gives no sound
        ' and no action.
        If Not (Me.m_selectedKeyIndex < 0 OrElse (Me.m_selectedKeyIndex <> FindSelectedKeyIndex(e.X, e.Y))) Then

            NorlanorCore.Instance.DeviceManager.AUDIO_PlayWav(AUDIO_KEYBOARD)

            Select Case Me.m_currentMode
                Case ModeEnum.MODE_NUMERIC
                    Me.OnNumericKeyClick()
                Case ModeEnum.MODE_DATETIME
                    Me.OnDateKeyClick()
                Case ModeEnum.MODE_SIGNATURE
                    Me.OnSignatureKeyClick()
                Case Else
                    Me.OnAlphaKeyClick()
            End Select
        End If


        ' Clears the pressed state after dispatch; the full invalidate makes any mode change made
        ' by the handler appear on the next paint.
        Me.m_selectedKeyIndex = -1
        Me.m_selectedKeyOverlay.Visible = False
        Me.Invalidate()


    End Sub

    ''' <summary>
    ''' Plays the key sound, shortens the interval after the first tick (80 ms for years, 150 ms
    ''' otherwise) and applies one step to the held key's field.
    ''' </summary>
    Private Sub m_tmrMouseHold_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs)
        NorlanorCore.Instance.DeviceManager.AUDIO_PlayWav(AUDIO_KEYBOARD)

        Me.m_tmrMouseHold.Interval = If(Me.m_mouseHoldInterval = 0, 80, 150)
        ' m_mouseHoldInterval holds the DateInterval value chosen in OnMouseDown, so the cast
        ' gives back the field to change.
        Me.AdjustDate(CType(Me.m_mouseHoldInterval, DateInterval), Me.m_mouseHoldIncrement)
    End Sub

#End Region

#Region " Key Press Handlers "

    ''' <summary>
    ''' Acts on a released alpha key: characters go through AddText and its validation; shift,
    ''' extended and symbol keys move among the six layers and invalidate so OnPaint redraws the
    ''' labels; left and right move the caret; back deletes.
    ''' </summary>
    Private Sub OnAlphaKeyClick()
        'Main keys
        Select Case Me.m_selectedKeyIndex
            Case 0, 1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12, 13, 14, 15, 16, 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27
                Me.AddText(Me.m_textKeyAlpha(Me.m_currentMode, Me.m_selectedKeyIndex))
            ' Shift flips caps within the current family, e.g. MODE_ALPHA_EXTENDED becomes
            ' MODE_ALPHA_EXTENDED_CAPS and back.
            Case 28
                Select Case Me.m_currentMode
                    Case ModeEnum.MODE_ALPHA
                        Me.m_currentMode = ModeEnum.MODE_ALPHA_CAPS
                    Case ModeEnum.MODE_ALPHA_CAPS
                        Me.m_currentMode = ModeEnum.MODE_ALPHA
                    Case ModeEnum.MODE_ALPHA_EXTENDED
                        Me.m_currentMode = ModeEnum.MODE_ALPHA_EXTENDED_CAPS
                    Case ModeEnum.MODE_ALPHA_EXTENDED_CAPS
                        Me.m_currentMode = ModeEnum.MODE_ALPHA_EXTENDED
                    Case ModeEnum.MODE_ALPHA_SYMBOL
                        Me.m_currentMode = ModeEnum.MODE_ALPHA_SYMBOL_CAPS
                    Case ModeEnum.MODE_ALPHA_SYMBOL_CAPS
                        Me.m_currentMode = ModeEnum.MODE_ALPHA_SYMBOL
                End Select
                Me.Invalidate()
            Case 29
                Me.OnCancelClick()
            ' Extended toggle: plain or symbol layers go to extended letters and extended goes
            ' back to plain letters, keeping the caps state.
            Case 30
                Select Case Me.m_currentMode
                    Case ModeEnum.MODE_ALPHA, ModeEnum.MODE_ALPHA_SYMBOL
                        Me.m_currentMode = ModeEnum.MODE_ALPHA_EXTENDED
                    Case ModeEnum.MODE_ALPHA_CAPS, ModeEnum.MODE_ALPHA_SYMBOL_CAPS
                        Me.m_currentMode = ModeEnum.MODE_ALPHA_EXTENDED_CAPS
                    Case ModeEnum.MODE_ALPHA_EXTENDED
                        Me.m_currentMode = ModeEnum.MODE_ALPHA
                    Case ModeEnum.MODE_ALPHA_EXTENDED_CAPS
                        Me.m_currentMode = ModeEnum.MODE_ALPHA_CAPS
                End Select
                Me.Invalidate()
            Case 31
                Me.AddText(" ")
            ' Symbol toggle, mirroring key 30: plain or extended layers go to symbols and symbols
            ' go back to plain letters, keeping the caps state.
            Case 32
                Select Case Me.m_currentMode
                    Case ModeEnum.MODE_ALPHA, ModeEnum.MODE_ALPHA_EXTENDED
                        Me.m_currentMode = ModeEnum.MODE_ALPHA_SYMBOL
                    Case ModeEnum.MODE_ALPHA_CAPS, ModeEnum.MODE_ALPHA_EXTENDED_CAPS
                        Me.m_currentMode = ModeEnum.MODE_ALPHA_SYMBOL_CAPS
                    Case ModeEnum.MODE_ALPHA_SYMBOL
                        Me.m_currentMode = ModeEnum.MODE_ALPHA
                    Case ModeEnum.MODE_ALPHA_SYMBOL_CAPS
                        Me.m_currentMode = ModeEnum.MODE_ALPHA_CAPS
                End Select
                Me.Invalidate()
            Case 33
                Me.OnOKClick()
            Case 34
                ' Arrow keys drop any selection and move the caret one place, stopping at either
                ' end of the text.
                Me.m_textBox.SelectionLength = 0
                If Me.m_textBox.SelectionStart > 0 Then
                    Me.m_textBox.SelectionStart -= 1
                End If
            Case 35
                Me.m_textBox.SelectionLength = 0
                If Me.m_textBox.SelectionStart < Me.m_textBox.Text.Length Then
                    Me.m_textBox.SelectionStart += 1
                End If
            ' Backspace with no selection removes the character before the caret and moves the
            ' caret back, e.g. "abc" with the caret at 2 becomes "ac" with the caret at 1; with a
            ' selection it removes the selection and leaves the caret at its start. With the caret
            ' at 0 and no selection nothing happens.
            Case 36
                Dim index As Integer
                If Me.m_textBox.Text.Length > 0 AndAlso (Me.m_textBox.SelectionStart > 0 Or Me.m_textBox.SelectionLength > 0) Then
                    index = Me.m_textBox.SelectionStart
                    If Me.m_textBox.SelectionLength = 0 Then
                        Me.m_textBox.Text = Me.m_textBox.Text.Remove(Me.m_textBox.SelectionStart - 1, 1)
                        If index > 0 Then
                            Me.m_textBox.SelectionStart = index - 1
                        End If
                    Else
                        Me.m_textBox.Text = Me.m_textBox.Text.Remove(Me.m_textBox.SelectionStart, Me.m_textBox.SelectionLength)
                        Me.m_textBox.SelectionStart = index
                    End If
                End If
        End Select

    End Sub

    ''' <summary>
    ''' Cancel and Clear act only for ShowSignature. Clear turns capture back on, discards stored
    ''' data and points, and marks the box dirty so the next paint shows it empty with the
    ''' placeholder. Key 2 saves through OK when capturing and closes through Cancel for read-only
    ''' pads, so a read-only signature is never written back.
    ''' </summary>
    Private Sub OnSignatureKeyClick()
        'Main keys
        Select Case Me.m_selectedKeyIndex
            Case 0
                If Me.Args.SipType <> SipType.ShowSignature Then
                    Exit Sub
                End If
                Me.OnCancelClick()
            Case 1
                If Me.Args.SipType <> SipType.ShowSignature Then
                    Exit Sub
                End If
                Me.m_sig_isCaptureOn = True
                Me.m_signatureData = String.Empty
                Me.m_sig_isBufferDirty = True
                Me.m_sig_currentMove = 0
                Me.Invalidate(Me.m_rectSignature)
            Case 2
                If Me.Args.SipType = SipType.ShowSignature Then
                    Me.OnOKClick()
                Else
                    Me.OnCancelClick()
                End If
        End Select
    End Sub


    ''' <summary>
    ''' Same behaviour as the alpha handler's character, Cancel, OK, arrow and back keys, mapped
    ''' onto numeric indices 0-11, 12, 13, 14-15 and 16.
    ''' </summary>
    Private Sub OnNumericKeyClick()
        'Main keys
        Select Case Me.m_selectedKeyIndex
            Case 0, 1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11
                Me.AddText(Me.m_textKeyNumeric(Me.m_selectedKeyIndex))
            Case 12
                Me.OnCancelClick()
            Case 13
                Me.OnOKClick()
            Case 14
                Me.m_textBox.SelectionLength = 0
                If Me.m_textBox.SelectionStart > 0 Then
                    Me.m_textBox.SelectionStart -= 1
                End If
            Case 15
                Me.m_textBox.SelectionLength = 0
                If Me.m_textBox.SelectionStart < Me.m_textBox.Text.Length Then
                    Me.m_textBox.SelectionStart += 1
                End If
            Case 16
                Dim index As Integer
                If Me.m_textBox.Text.Length > 0 AndAlso (Me.m_textBox.SelectionStart > 0 Or Me.m_textBox.SelectionLength > 0) Then
                    index = Me.m_textBox.SelectionStart
                    If Me.m_textBox.SelectionLength = 0 Then
                        Me.m_textBox.Text = Me.m_textBox.Text.Remove(Me.m_textBox.SelectionStart - 1, 1)
                        If index > 0 Then
                            Me.m_textBox.SelectionStart = index - 1
                        End If
                    Else
                        Me.m_textBox.Text = Me.m_textBox.Text.Remove(Me.m_textBox.SelectionStart, Me.m_textBox.SelectionLength)
                        Me.m_textBox.SelectionStart = index
                    End If
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Spinner keys step one field of m_date by one; Now resets m_date and the text to the current
    ''' time; key 13 only empties the text box, which SetDataValue then turns into Date.MinValue.
    ''' </summary>
    Private Sub OnDateKeyClick()
        'Main keys
        Select Case Me.m_selectedKeyIndex
            Case 0
                Me.AdjustDate(DateInterval.Year, 1)
            Case 1
                Me.AdjustDate(DateInterval.Year, -1)
            Case 2
                Me.AdjustDate(DateInterval.Month, 1)
            Case 3
                Me.AdjustDate(DateInterval.Month, -1)
            Case 4
                Me.AdjustDate(DateInterval.Day, 1)
            Case 5
                Me.AdjustDate(DateInterval.Day, -1)
            Case 6
                Me.AdjustDate(DateInterval.Hour, 1)
            Case 7
                Me.AdjustDate(DateInterval.Hour, -1)
            Case 8
                Me.AdjustDate(DateInterval.Minute, 1)
            Case 9
                Me.AdjustDate(DateInterval.Minute, -1)
            Case 10
                Me.OnCancelClick()
            Case 11
                Me.m_date = Date.Now
                Me.m_textBox.Text = Me.m_date.ToString(m_dateFormatString)
            Case 12
                Me.OnOKClick()
            Case 13
                Me.m_textBox.Text = ""
        End Select
    End Sub

#End Region

#Region " Action Handlers "

    ''' <summary>
    ''' Discards the edit and hides without writing the property. The caller's orientation is
    ''' restored before hiding, with painting blanked and the text box hidden during the switch as
    ''' in Show.
    ''' </summary>
    Private Sub OnCancelClick()
        Me.ClearData()
        If Me.m_myScreenOrientation.Equals(Me.m_callerScreenOrientation) = False Then
            Me.m_isChangingOrientation = True
            Me.m_textBox.Visible = False
            SystemSettings.ScreenOrientation = Me.m_callerScreenOrientation
        End If

        MyBase.Hide()
        Me.m_isChangingOrientation = False
    End Sub

    ''' <summary>
    ''' SetDataValue must run before ClearData, because it reads m_currentMode and the signature
    ''' state that ClearData resets.
    ''' </summary>
    Private Sub OnOKClick()
        Me.SetDataValue()
        Me.ClearData()
        If Me.m_myScreenOrientation.Equals(Me.m_callerScreenOrientation) = False Then
            Me.m_isChangingOrientation = True
            Me.m_textBox.Visible = False
            SystemSettings.ScreenOrientation = Me.m_callerScreenOrientation
        End If

        MyBase.Hide()
        Me.m_isChangingOrientation = False
    End Sub

    ''' <summary>
    ''' Resetting both modes to MODE_NONE makes the first paint after the next Args assignment
    ''' rebuild the buffer even if the same mode is chosen again.
    ''' </summary>
    Private Sub ClearData()
        Me.m_currentMode = ModeEnum.MODE_NONE
        Me.m_prevMode = ModeEnum.MODE_NONE
        Me.m_signatureData = String.Empty
        Me.m_sig_isCaptureOn = False
        Me.m_sig_currentMove = 0
        Me.m_sig_isBufferDirty = True
    End Sub


#End Region

#Region " Private Methods "
    ''' <summary>
    ''' A lookup that returns its own key is treated as a missing resource and replaced by a
    ''' built-in .NET format string.
    ''' </summary>
    Private Sub LoadDateFormats()
        m_strFormatDate = CultureManager.GetString("System.DateFormat")
        If m_strFormatDate.Equals("System.DateFormat") Then
            m_strFormatDate = "yyyy-MMM-dd (ddd)"
        End If
        m_strFormatTime = CultureManager.GetString("System.TimeFormat")
        If m_strFormatTime.Equals("System.TimeFormat") Then
            m_strFormatTime = "hh:mm tt"
        End If
        m_strFormatDateTime = CultureManager.GetString("System.DateTimeFormat")
        If m_strFormatDateTime.Equals("System.DateTimeFormat") Then
            m_strFormatDateTime = "yyyy-MMM-dd hh:mm tt (ddd)"
        End If
    End Sub

    ''' <summary>
    ''' Steps m_date with DateAdd and shows it formatted. A step that would leave the DateTime range
    ''' throws and leaves the date unchanged; month and year steps clamp the day to the target
    ''' month, e.g. January 31 plus one month gives the last day of February.
    ''' </summary>
    Private Sub AdjustDate(ByVal interval As DateInterval, ByVal value As Integer)
        Try
            Me.m_date = DateAdd(interval, value, Me.m_date)
        Catch
        End Try
        Me.m_textBox.Text = Me.m_date.ToString(m_dateFormatString)
        ' Date/time mode rebuilds the buffer on every paint, so this redraws the whole keypad.
        Me.Invalidate()
    End Sub

    ''' <summary>
    ''' Builds the text that typing s at the caret would produce, replacing any selection, and
    ''' commits it only if ValidateText accepts it; the caret then moves one past the insertion
    ''' point. Rejected input leaves text and caret unchanged.
    ''' </summary>
    Private Sub AddText(ByVal s As String)
        Dim selectionStart As Integer = Me.m_textBox.SelectionStart
        Dim newText As String

        If Me.m_textBox.SelectionLength = 0 Then
            newText = Me.m_textBox.Text.Insert(Me.m_textBox.SelectionStart, s)
            If Me.ValidateText(newText) Then
                Me.m_textBox.Text = newText
                ' Advancing by 1 matches the single-character strings every key supplies.
                Me.m_textBox.SelectionStart = selectionStart + 1
            End If
        Else
            newText = Me.m_textBox.Text.Remove(Me.m_textBox.SelectionStart, Me.m_textBox.SelectionLength).Insert(selectionStart, s)
            If Me.ValidateText(newText) Then
                Me.m_textBox.Text = newText
                Me.m_textBox.SelectionLength = 0
                Me.m_textBox.SelectionStart = selectionStart + 1
            End If
        End If

        ' The text box gets focus after every key, whether or not the text changed.
        If Not Me.m_textBox.Focused Then
            Me.m_textBox.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Accepts a candidate text when it fits m_maxLen (if positive), matches the regex chosen by
    ''' the mask's integer value, and, in numeric mode, any numeric-looking text converts to the
    ''' target property type, or its underlying type for Nullable, with invariant culture.
    ''' </summary>
    Private Function ValidateText(ByVal TempText As String) As Boolean

        Dim operationSucceeded As Boolean = True

        If Me.m_maxLen > 0 AndAlso TempText.Length > Me.m_maxLen Then
            operationSucceeded = False
        End If

        If operationSucceeded Then
            ' The EditMask value is used as a list index, so masks used with text input must have
            ' values 0 to 6 in the order the constructor adds the patterns.
            operationSucceeded = Me.m_masks(Convert.ToInt16(CInt(Me.m_mask))).Match(TempText).Success
        End If

        If operationSucceeded Then
            If Me.m_currentMode = ModeEnum.MODE_NUMERIC Then
                Try
                    ' Text that IsNumeric rejects, such as "" or "-", skips the conversion check
                    ' and is accepted, so partial entries can be typed; a conversion failure such
                    ' as "300" for a Byte property rejects the keystroke.
                    If IsNumeric(TempText) Then
                        If Me.Args.TargetPropertyType.IsGenericType AndAlso Me.Args.TargetPropertyType.GetGenericTypeDefinition() Is GetType(System.Nullable(Of )) Then
                            Convert.ChangeType(TempText, [Nullable].GetUnderlyingType(Me.Args.TargetPropertyType), System.Globalization.CultureInfo.InvariantCulture)
                        Else
                            Convert.ChangeType(TempText, Me.Args.TargetPropertyType, System.Globalization.CultureInfo.InvariantCulture)
                        End If
                    End If
                Catch
                    operationSucceeded = False
                End Try
            End If
        End If

        Return operationSucceeded
    End Function

#End Region

#Region " Private Auxilliary Methods "

    ''' <summary>
    ''' Hit-tests the active mode's key rectangles in index order and returns the first that
    ''' contains the point, or -1. Date/time mode tests only the spinner range the mask uses and
    ''' then the fixed keys 10-13.
    ''' </summary>
    Private Function FindSelectedKeyIndex(ByVal x As Integer, ByVal y As Integer) As Integer
        Dim index As Integer = -1
        Select Case Me.m_currentMode
            Case ModeEnum.MODE_NUMERIC
                For i As Integer = 0 To 16
                    If Not Me.m_rectKeyNumeric(i).Contains(x, y) Then
                        Continue For
                    End If
                    index = i
                    Exit For
                Next
            Case ModeEnum.MODE_DATETIME
                Dim indStart As Integer = 0
                Dim indEnd As Integer = 0
                Select Case Me.Args.Mask
                    Case EditMask.Dates
                        indStart = 0
                        indEnd = 5
                    Case EditMask.Times
                        indStart = 6
                        indEnd = 9
                    Case EditMask.DateTimes
                        indStart = 0
                        indEnd = 9
                End Select

                For i As Integer = indStart To indEnd
                    If Not Me.m_rectKeyDate(i).Contains(x, y) Then
                        Continue For
                    End If
                    index = i
                    Exit For
                Next

                For i As Integer = 10 To 13
                    If Not Me.m_rectKeyDate(i).Contains(x, y) Then
                        Continue For
                    End If
                    index = i
                    Exit For
                Next
            Case ModeEnum.MODE_SIGNATURE
                For i As Integer = 0 To 2
                    If Not Me.m_rectKeySignature(i).Contains(x, y) Then
                        Continue For
                    End If
                    index = i
                    Exit For
                Next

            Case Else
                ' Any mode not listed above, including MODE_NONE, uses the alpha rectangles.
                For i As Integer = 0 To 36
                    If Not Me.m_rectKeyAlpha(i).Contains(x, y) Then
                        Continue For
                    End If
                    index = i
                    Exit For
                Next
        End Select

        Return index
    End Function

    ''' <summary>
    ''' Converts the edit to the target property's type and writes it with PropertyUtil. Numeric
    ''' text goes through Convert.ChangeType with invariant culture, and an empty field becomes
    ''' Nothing for Nullable types or NullUtil's logical null otherwise. Date/time writes m_date, or
    ''' Date.MinValue if the text box was emptied; a signature is re-encoded only while capture is
    ''' on, so a stored one shown with capture off is written back unchanged; other modes write the
    ''' raw text.
    ''' </summary>
    Private Sub SetDataValue()
        Dim val As Object

        Select Case Me.m_currentMode
            Case ModeEnum.MODE_NUMERIC
                If Not String.IsNullOrEmpty(Me.m_textBox.Text) Then
                    Dim s As String = If(String.IsNullOrEmpty(Me.m_textBox.Text), "0", Me.m_textBox.Text)
                    If Me.Args.TargetPropertyType.IsGenericType AndAlso Me.Args.TargetPropertyType.GetGenericTypeDefinition() Is GetType(System.Nullable(Of )) Then
                        val = Convert.ChangeType(s, [Nullable].GetUnderlyingType(Me.Args.TargetPropertyType), System.Globalization.CultureInfo.InvariantCulture)
                    Else
                        val = Convert.ChangeType(s, Me.Args.TargetPropertyType, System.Globalization.CultureInfo.InvariantCulture)
                    End If
                Else
                    If Me.Args.TargetPropertyType.IsGenericType AndAlso Me.Args.TargetPropertyType.GetGenericTypeDefinition() Is GetType(System.Nullable(Of )) Then
                        val = Nothing
                    Else
                        val = NullUtil.GetLogicalNull(Me.Args.TargetPropertyType)
                    End If
                End If
            Case ModeEnum.MODE_DATETIME
                If String.IsNullOrEmpty(Me.m_textBox.Text) Then
                    val = Date.MinValue
                Else
                    val = Me.m_date
                End If
            Case ModeEnum.MODE_SIGNATURE
                If Me.m_sig_isCaptureOn Then
                    Me.EncodeSigData()
                End If
                val = Me.m_signatureData
            Case Else
                val = Me.m_textBox.Text
        End Select

        PropertyUtil.SetPropertyValue(Me.Args.TargetDataSource, Me.Args.TargetPropertyName, val)

    End Sub

    ''' <summary>
    ''' Resets date, signature and text, then loads the property value according to m_currentMode. A
    ''' Date is copied and formatted; a signature is kept unless AutoClearSignature is set, and
    ''' capture is turned on only for editable pads whose data has five or fewer characters; any
    ''' other value becomes text with the caret at the end. Nothing gives the current time, an empty
    ''' signature or empty text.
    ''' </summary>
    Private Sub GetDataValue()
        Dim text As Object = PropertyUtil.GetPropertyValue(Me.Args.TargetDataSource, Me.Args.TargetPropertyName)

        Me.m_date = Date.Now
        Me.m_signatureData = String.Empty
        Me.m_textBox.Text = String.Empty

        If text IsNot Nothing Then

            Select Case Me.m_currentMode
                Case ModeEnum.MODE_DATETIME
                    ' DirectCast requires the property value to be a boxed Date; any other type
                    ' throws here.
                    Me.m_date = DirectCast(text, Date)
                    Me.m_textBox.Text = Me.m_date.ToString(m_dateFormatString)
                Case ModeEnum.MODE_SIGNATURE
                    If Me.Args.AutoClearSignature Then
                        Me.m_signatureData = ""
                    Else
                        Me.m_signatureData = text.ToString()

                    End If


                    If String.IsNullOrEmpty(Me.m_signatureData) OrElse Me.m_signatureData.Length <= 5 Then
                        If Me.Args.SipType <> SipType.ShowSignatureReadOnly Then
                            Me.m_sig_isCaptureOn = True
                            Me.m_sig_currentMove = 0
                        Else
                            Me.m_sig_isCaptureOn = False
                        End If
                    Else
                        Me.m_sig_isCaptureOn = False
                    End If
                    Me.m_sig_isBufferDirty = True
                Case Else
                    Me.m_textBox.Text = text.ToString()
                    Me.m_textBox.SelectionLength = 0
                    Me.m_textBox.SelectionStart = Me.m_textBox.Text.Length

            End Select

        Else

            Select Case Me.m_currentMode
                Case ModeEnum.MODE_DATETIME
                    Me.m_date = Date.Now
                    Me.m_textBox.Text = Me.m_date.ToString(m_dateFormatString)
                Case ModeEnum.MODE_SIGNATURE
                    If Me.Args.SipType <> SipType.ShowSignatureReadOnly Then
                        Me.m_sig_isCaptureOn = True
                        Me.m_sig_currentMove = 0
                    Else
                        Me.m_sig_isCaptureOn = False
                    End If
                    Me.m_sig_isBufferDirty = True
                    Me.m_signatureData = String.Empty
                Case Else
                    Me.m_textBox.Text = String.Empty
            End Select

        End If

    End Sub

#End Region

    ''' <summary>
    ''' Values 0-5 double as row indices into m_textKeyAlpha, so the six alpha modes must keep these
    ''' numbers; MODE_NONE marks the buffer as drawn for no mode.
    ''' </summary>
    Private Enum ModeEnum
        MODE_NONE = -1
        MODE_ALPHA = 0
        MODE_ALPHA_CAPS = 1
        MODE_ALPHA_EXTENDED = 2
        MODE_ALPHA_EXTENDED_CAPS = 3
        MODE_ALPHA_SYMBOL = 4
        MODE_ALPHA_SYMBOL_CAPS = 5
        MODE_NUMERIC = 6
        MODE_DATETIME = 7
        MODE_SIGNATURE = 9
    End Enum

#Region " Selected Key Overlay "

    ''' <summary>
    ''' Child control that paints the overlay bitmap with color-keyed transparency and centers its
    ''' Text in the area above a scaled 10-pixel strip at the bottom.
    ''' </summary>
    Friend Class SelectedKeyOverlay
        Inherits Control


        Private m_bmp As Bitmap
        Private m_ia As ImageAttributes
        Private m_brushKeyAlpha As SolidBrush
        Private m_rectAlpha As Rectangle

        Public Sub New()
            m_bmp = New Bitmap(Assembly.GetExecutingAssembly().GetManifestResourceStream("selected_overlay_64_64.png"))

            m_ia = New ImageAttributes()
            ' Pixels of exactly ARGB (255, 0, 128) are drawn transparent, so the keyboard shows
            ' through around the overlay shape.
            m_ia.SetColorKey(Color.FromArgb(255, 0, 128), Color.FromArgb(255, 0, 128))

            m_brushKeyAlpha = New SolidBrush(Color.Black)

            Me.Font = New Font(FontFamily.GenericSansSerif, 24, FontStyle.Bold)

        End Sub

        ''' <summary>
        ''' Empty so that only the bitmap and text are painted and the control's area is not cleared
        ''' first.
        ''' </summary>
        Protected Overrides Sub OnPaintBackground(ByVal pevent As System.Windows.Forms.PaintEventArgs)
        End Sub

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)

            e.Graphics.DrawImage(m_bmp, New Rectangle(0, 0, Me.Width, Me.Height), 0, 0, m_bmp.Width, m_bmp.Height,
                GraphicsUnit.Pixel, m_ia)


            NorlanorDraw.DrawStringAligned(Me.Text, Me.Font, m_brushKeyAlpha, Alignment.MidCenter, m_rectAlpha, e.Graphics)


        End Sub
        ''' <summary>
        ''' Width the text rectangle was last computed for; it starts at 0, so the first resize to a
        ''' nonzero width always computes it.
        ''' </summary>
        Private prevWidth As Integer
        ''' <summary>
        ''' The text rectangle is recomputed only when the width changes; a change of height alone
        ''' keeps the previous rectangle.
        ''' </summary>
        Protected Overrides Sub OnResize(ByVal e As EventArgs)
            MyBase.OnResize(e)
            If Me.Width = prevWidth Then
                Exit Sub
            End If

            ' Leaving out the bottom strip moves the centered character upward within the overlay
            ' bitmap.
            m_rectAlpha = New Rectangle(0, 0, Me.Width, Me.Height - NorlanorDraw.ScaleCoordinate(10))

            prevWidth = Me.Width
        End Sub


    End Class

#End Region

End Class 'NorlanorSipFull

' Pop-up screen that, when started, paints a darkened capture of the screen behind it with a
' rounded, bordered frame centred on it, and holds its child controls in a panel inside that
' frame. InitializeControls moves the controls into the panel, OnStarting builds the background
' bitmap and positions the panel, and OnPaintBackground only copies that bitmap. The wait screen
' base class adds a worker thread that runs DoWork on activation. It also adds a timer that steps
' an animation counter until the worker clears IsWorking, and then moves the screen to "Done".
Imports Norlanor

Public Class NorlanorPopUp
  Inherits NorlanorScreen

#Region "Private Data"
  ''' <summary>
  ''' Pre-rendered background, rebuilt on each OnStarting and owned by this screen.
  ''' </summary>
  Private m_bmpBuffer As Bitmap

  Private m_brBorderFrame As New SolidBrush(Color.Gray)
  Private m_brBorder As New SolidBrush(Color.Goldenrod)
  Private m_brBorderHiLite As New System.Drawing.SolidBrush(Color.White)
  Private m_brBorderShadow As New System.Drawing.SolidBrush(Color.Black)
  Private m_brInterior As New System.Drawing.SolidBrush(Color.CornflowerBlue)

  Private m_Panel As Panel
#End Region

  Public Sub New(ByVal configFilePath As String)
    MyBase.New(configFilePath)
  End Sub

#Region "Overrides"
  ''' <summary>
  ''' Each brush and the buffer are disposed once and then set to Nothing. The base Dispose runs in
  ''' Finally, so it happens even if one of them throws.
  ''' </summary>
  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    Try
      If disposing = True Then
        If Not m_bmpBuffer Is Nothing Then
          m_bmpBuffer.Dispose()
          m_bmpBuffer = Nothing
        End If

        If Not m_brBorder Is Nothing Then
          m_brBorder.Dispose()
          m_brBorder = Nothing
        End If

        If Not m_brBorderFrame Is Nothing Then
          m_brBorderFrame.Dispose()
          m_brBorderFrame = Nothing
        End If

        If Not m_brBorderHiLite Is Nothing Then
          m_brBorderHiLite.Dispose()
          m_brBorderHiLite = Nothing
        End If

        If Not m_brBorderShadow Is Nothing Then
          m_brBorderShadow.Dispose()
          m_brBorderShadow = Nothing
        End If

        If Not m_brInterior Is Nothing Then
          m_brInterior.Dispose()
          m_brInterior = Nothing
        End If


      End If
    Catch ex As Exception
      If disposing Then
        'Intentionally throwing new exception to preserve stack trace of ex.
        Throw New Exception("Error in NorlanorPopUp.Dispose - See Inner Exception.", ex)
      Else
        Throw ex
      End If
    Finally
      MyBase.Dispose(disposing)
    End Try
  End Sub

  Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
    ' Relies on OnStarting having created the buffer before the first background paint.
    e.Graphics.DrawImage(m_bmpBuffer, 0, 0)
  End Sub
#End Region


  Protected Overrides Sub InitializeControls()
    MyBase.InitializeControls()
    If m_Panel Is Nothing Then
      m_Panel = New Panel
    End If

    ' Runs backwards because reparenting a child removes it from Me.Controls, which would shift
    ' later children to lower indices in a forward loop.
    For i As Integer = Me.Controls.Count - 1 To 0 Step -1
      Dim ctlChild As Control = Me.Controls(i)
      If ctlChild.Parent Is Me Then
        ctlChild.Parent = Nothing
        ctlChild.Parent = m_Panel
      End If
    Next
    ' The panel is attached only after the loop, so it is never moved into itself.
    m_Panel.Parent = Me

  End Sub

  Protected Overrides Sub OnStarting()
    MyBase.OnStarting()
    m_brBorder.Color = ThemeManager.CurrentTheme.GetColor("border")
    m_brBorderFrame.Color = ThemeManager.CurrentTheme.GetColor("popup.border")
    m_brInterior.Color = ThemeManager.CurrentTheme.GetColor("popup.back")
    m_brBorderHiLite.Color = ThemeManager.CurrentTheme.GetColor("highlight")
    m_brBorderShadow.Color = ThemeManager.CurrentTheme.GetColor("shadow")

    ' Any buffer from an earlier start is released before a new one is made at the current client
    ' size.
    If Not m_bmpBuffer Is Nothing Then
      m_bmpBuffer.Dispose()
      m_bmpBuffer = Nothing
    End If

    m_bmpBuffer = New Bitmap(Me.ClientRectangle.Width, Me.ClientRectangle.Height)
    Dim gBuffer As Graphics = Graphics.FromImage(m_bmpBuffer)
    Dim screenImage As Bitmap = Nothing
    Dim screenImageAlpha As Bitmap

    screenImage = NorlanorDraw.CaptureScreen(Me.RectangleToScreen(Me.ClientRectangle))
    gBuffer.DrawImage(screenImage, 0, 0)
    screenImage.Dispose()
    screenImage = Nothing

    Dim shadowRect As Rectangle = Me.ClientRectangle
    ' A solid black bitmap the size of the client area is blended over the screen capture at level
    ' 60, darkening everything behind the pop-up.
    screenImageAlpha = New Bitmap(shadowRect.Width, Me.ClientRectangle.Height)
    Dim gx As Graphics = Graphics.FromImage(screenImageAlpha)
    gx.Clear(Color.Black)
    gx.Dispose()
    NorlanorDraw.DrawImageAlpha(gBuffer, screenImageAlpha, 0, 0, 60)
    screenImageAlpha.Dispose()

    Dim width As Integer = NorlanorDraw.ScaleCoordinate(m_configWidth)
    Dim height As Integer = NorlanorDraw.ScaleCoordinate(m_configHeight)
    ' Centres the configured size in the client area. With an 800x600 client, a 400x300 window and
    ' ScaleCoordinate returning its input, x is 200 and y is 150.
    Dim x As Integer = (Me.ClientRectangle.Width - width) \ 2
    Dim y As Integer = (Me.ClientRectangle.Height - height) \ 2

    Dim borderOffset As Integer = NorlanorDraw.ScaleCoordinate(4)
    Dim gapWidth As Integer = NorlanorDraw.ScaleCoordinate(5)
    Dim margin As Integer = NorlanorDraw.ScaleCoordinate(5)
    Dim shadowRadius As Integer = NorlanorDraw.ScaleCoordinate(9)
    Dim rectWindow As Rectangle = New Rectangle(x, y, width, height)


    ' In that example, the gap of 5 gives an interior of (195,145,410,310). The outer frame is
    ' widened by the shadow of 9 on each side plus the border offset of 4, giving
    ' (186,136,432,332).
    Dim innerRectGap As Rectangle = New Rectangle(rectWindow.X - gapWidth, rectWindow.Y - gapWidth, rectWindow.Width + (gapWidth * 2), rectWindow.Height + (gapWidth * 2))

    Dim outerRect As Rectangle = New Rectangle(innerRectGap.X - shadowRadius, innerRectGap.Y - shadowRadius, innerRectGap.Width + (shadowRadius * 2) + borderOffset, innerRectGap.Height + (shadowRadius * 2) + borderOffset)

    NorlanorDraw.FillRoundedRectangle3D(gBuffer, outerRect, margin, borderOffset, _
                                m_brBorder, m_brBorderFrame, m_brBorderHiLite, m_brBorderShadow)

    NorlanorDraw.FillRoundedRectangle(gBuffer, m_brInterior, innerRectGap, gapWidth)

    gBuffer.Dispose()

    ' The panel covers the window rectangle inside the gap ring and takes the interior colour, so
    ' the ring and panel read as one surface.
    m_Panel.Bounds = rectWindow
    m_Panel.BackColor = m_brInterior.Color

  End Sub

End Class


''' <summary>
''' Wait pop-up that starts DoWork on a new thread each time it is activated with no earlier work
''' still running, and animates while the work runs. When the work ends it moves to "Done",
''' unless it was cancelled, failed or is set to pause.
''' </summary>
Public MustInherit Class NorlanorPopUp_WaitScreenBase
  Inherits NorlanorPopUp

  Private m_AnimationTimer As Timer
  Private m_animationSequence As Integer
  Private m_animationLength As Integer

  ''' <summary>
  ''' Worker running DoWork, kept so that re-activation while it is alive does not start a second
  ''' one.
  ''' </summary>
  Private m_workThread As Threading.Thread

  ''' <summary>
  ''' Set to False by the worker thread and read by the timer tick to detect that the work has
  ''' ended.
  ''' </summary>
  Private m_working As Boolean
  Private m_hasError As Boolean
  Private m_pauseWhenComplete As Boolean
  Private m_allowCancel As Boolean
  Private m_cancel As Boolean

  Private m_completeMessage As String
  Private m_waitMessageRK As String
  Private m_waitTitleRK As String


  Protected MustOverride Sub DoWork()

  Protected ReadOnly Property Cancel() As Boolean
    Get
      Return m_cancel
    End Get
  End Property

  Public Property AllowCancel() As Boolean
    Get
      Return m_allowCancel
    End Get
    Set(ByVal value As Boolean)
      m_allowCancel = value
    End Set
  End Property

  Public ReadOnly Property AnimationSequence() As Integer
    Get
      Return m_animationSequence
    End Get
  End Property

  ''' <summary>
  ''' Animation length
  ''' </summary>
  Public Property AnimationLength() As Integer
    Get
      Return m_animationLength
    End Get
    Set(ByVal value As Integer)
      m_animationLength = value
    End Set
  End Property


  ''' <summary>
  ''' Animation interval (ms)
  ''' </summary>
  Public Property AnimationInterval() As Integer
    Get
      Return m_AnimationTimer.Interval
    End Get
    Set(ByVal value As Integer)
      m_AnimationTimer.Interval = value
    End Set
  End Property

  ''' <summary>
  ''' Indicates the behaivior when the worker completes.
  ''' True - Will remain in wait screen state until user clicks ok/cancel
  ''' False - Will move to "Done" state or other state immediately.
  ''' </summary>
  Public Property PauseWhenComplete() As Boolean
    Get
      Return m_pauseWhenComplete
    End Get
    Set(ByVal value As Boolean)
      m_pauseWhenComplete = value
    End Set
  End Property

  Public ReadOnly Property WaitMessage() As String
    Get
      If Not String.IsNullOrEmpty(m_waitMessageRK) Then
        Return CultureManager.GetString(m_waitMessageRK)
      End If
      Return String.Empty
    End Get
  End Property

  Public Property WaitMessageRK() As String
    Get
      Return m_waitMessageRK
    End Get
    Set(ByVal value As String)
      m_waitMessageRK = value
    End Set
  End Property

  Public ReadOnly Property WaitTitle() As String
    Get
      If Not String.IsNullOrEmpty(m_waitTitleRK) Then
        Return CultureManager.GetString(m_waitTitleRK)
      End If
      Return String.Empty
    End Get
  End Property

  Public Property WaitTitleRK() As String
    Get
      Return m_waitTitleRK
    End Get
    Set(ByVal value As String)
      m_waitTitleRK = value
    End Set
  End Property

  Public Property IsWorking() As Boolean
    Get
      Return m_working
    End Get
    Set(ByVal value As Boolean)
      m_working = value
    End Set
  End Property

  Public Property HasError() As Boolean
    Get
      Return m_hasError
    End Get
    Set(ByVal value As Boolean)
      m_hasError = value
    End Set
  End Property


  Public Property CompleteMessage() As String
    Get
      Return m_completeMessage
    End Get
    Set(ByVal value As String)
      m_completeMessage = value
    End Set
  End Property

  ''' <summary>
  ''' Create a wait screen
  ''' </summary>
  Public Sub New(ByVal blueprintPath As String)
    MyBase.New(blueprintPath)

    'Wait screens should not generate alerts
    IgnoreAlerts = True

    ' By default the animation counter advances every 200 ms and cycles through 4 frames.
    m_AnimationTimer = New Timer
    m_AnimationTimer.Interval = 200
    m_animationLength = 4
    AddHandler m_AnimationTimer.Tick, AddressOf m_AnimationTimer_Tick
  End Sub

  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    If disposing AndAlso Not m_AnimationTimer Is Nothing Then
      RemoveHandler m_AnimationTimer.Tick, AddressOf m_AnimationTimer_Tick
      m_AnimationTimer.Dispose()
      m_AnimationTimer = Nothing
    End If
    MyBase.Dispose(disposing)
  End Sub

  Protected Overrides Sub OnActivated(ByVal e As System.EventArgs)
    MyBase.OnActivated(e)
    ' Activation while the earlier worker is still alive only resumes the animation.
    If Not m_workThread Is Nothing AndAlso m_workThread.IsAlive Then
      m_AnimationTimer.Enabled = True
      Exit Sub
    End If
    ' These are reset on each activation that starts new work, so a screen that is shown again
    ' starts uncancelled and without the old message.
    m_cancel = False
    m_completeMessage = String.Empty
    m_working = True
    m_AnimationTimer.Enabled = True

    m_workThread = New Threading.Thread(AddressOf DoWorkWrapper)
    m_workThread.Name = Me.GetType.FullName + "_DoWork"
    m_workThread.Start()

  End Sub

  Protected Overrides Sub OnDeactivate(ByVal e As System.EventArgs)
    If Not m_AnimationTimer Is Nothing Then
      m_AnimationTimer.Enabled = False
    End If
    ' Deactivation stops the timer and resets the frame counter, but leaves the worker thread
    ' running.
    m_animationSequence = 0
    MyBase.OnDeactivate(e)
  End Sub

  ''' <summary>
  ''' Resets the wait settings. The worker thread and IsWorking are left as they are.
  ''' </summary>
  Protected Overrides Sub ClearData()
    MyBase.ClearData()
    m_waitTitleRK = String.Empty
    m_waitMessageRK = String.Empty
    m_completeMessage = String.Empty
    m_hasError = False
    m_pauseWhenComplete = False
    m_allowCancel = False
    m_animationSequence = 0
  End Sub

  Private Sub m_AnimationTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs)
    m_animationSequence += 1
    ' With the default length of 4, the counter runs 1,2,3,4,1 and so on. A value of 0 means not
    ' animating.
    If m_animationSequence > m_animationLength Then
      m_animationSequence = 1
    End If

    'Stop animating and turn off timer when work is complete
    If Not m_working Then
      m_animationSequence = 0
      m_AnimationTimer.Enabled = False
      ' "Done" is entered only if no state change, failure or pause flag has been recorded since
      ' this work started.
      If Not m_cancel AndAlso Not m_hasError AndAlso Not m_pauseWhenComplete Then
        SetState("Done")
      End If
    End If
    Refresh()
  End Sub

  Private Sub DoWorkWrapper()
    Try
      DoWork()
    Catch ex As Exception
      ' Any exception from DoWork is swallowed here and reported only through HasError.
      HasError = True
    Finally
      ' Cleared in Finally so the timer tick sees the work end, whether DoWork returned or threw.
      IsWorking = False
    End Try
  End Sub

  Protected Overrides Sub SetState(ByVal state As String)
    ' Every state change, including the "Done" set by the timer tick, marks the work as cancelled
    ' before the base switches state. DoWork can read this through Cancel.
    m_cancel = True
    MyBase.SetState(state)
  End Sub

End Class

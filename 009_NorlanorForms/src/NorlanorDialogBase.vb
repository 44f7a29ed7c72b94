' Shows a modal dialog as a framed box centred over a dimmed snapshot of the screen. The string
' constructor builds controls from an XML blueprint and its includes, or from
' GenerateDefaultControls if that fails. It then calls InitializeControls, wires focus handlers
' across the control tree and moves every top-level child into one panel. ShowDialog must go
' through this class so that OnStarting paints the background bitmap and places that panel;
' OnPaintBackground only copies the bitmap. Focus changes are tracked so that
' IExtendedFocusControl implementers learn where focus came from.
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.Drawing
Imports Norlanor.Forms.Config

Public Class NorlanorDialogBase

       Private m_bmpBuffer As Bitmap
       ''' <summary>
       ''' These colours are only starting values; OnStarting replaces all five from the current
       ''' theme each time the dialog is shown.
       ''' </summary>
       Private m_brBorder As New SolidBrush(Color.Goldenrod)
       Private m_brBorderFrame As New SolidBrush(Color.Gray)
       Private m_brBorderHiLite As New SolidBrush(Color.White)
       Private m_brBorderShadow As New SolidBrush(Color.Black)
       Private m_brInterior As New SolidBrush(Color.CornflowerBlue)
       Private m_Panel As Panel
       Private m_prevFocusedControl As Control

       Private m_dialogWidth As Integer
       Private m_dialogHeight As Integer

       ''' <summary>
       ''' Unscaled size of the dialog box. OnStarting passes it through ScaleCoordinate and centres
       ''' it, so set it before ShowDialog; the string constructor starts it at 200.
       ''' </summary>
       Public Property DialogWidth() As Integer
           Get
               Return Me.m_dialogWidth
           End Get
           Set(ByVal value As Integer)
               Me.m_dialogWidth = value
           End Set
       End Property

       Public Property DialogHeight() As Integer
           Get
               Return Me.m_dialogHeight
           End Get
           Set(ByVal value As Integer)
               Me.m_dialogHeight = value
           End Set
       End Property

       ''' <summary>
       ''' This constructor does none of the setup below: the border, controls and panel stay
       ''' untouched and both dialog sizes stay 0.
       ''' </summary>
       Public Sub New()
           MyBase.New()
       End Sub

	Public Sub New(ByVal configFileName As String)
		MyBase.New()

           'This form is a modal child form, without a minimize, maximize
           'or close button, and with no Windows XP Style border.
           m_dialogWidth = 200
           m_dialogHeight = 200

           MyBase.MinimizeBox = False
           MyBase.MaximizeBox = False
           MyBase.ControlBox = False
           MyBase.FormBorderStyle = FormBorderStyle.None
           MyBase.WindowState = FormWindowState.Maximized
           ' Placed over the whole screen too, as Windows CE does with a maximized form.
           MyBase.StartPosition = FormStartPosition.Manual
           MyBase.Bounds = Screen.PrimaryScreen.Bounds

           ' Plain concatenation inserts no separator, so BlueprintPath must already end with one.
           Dim strFileName As String = NorlanorCore.Instance.EnvironmentManager.BlueprintPath & configFileName
           Dim bResult As Boolean = False

           ' bResult becomes True only if the file exists and deserialises to a non-null form;
           ' otherwise GenerateDefaultControls supplies the controls.
           If (IO.File.Exists(strFileName)) Then
               Dim cMainContainer As Norlanor.Forms.Config.cForm = Util.XMLUtil.FromXMLFile(Of cForm)(strFileName)
               If (cMainContainer IsNot Nothing) Then
                   DialogHeight = cMainContainer.Height
                   DialogWidth = cMainContainer.Width
                   If (cMainContainer.IncludeList IsNot Nothing) Then
                       For i As Integer = 0 To cMainContainer.IncludeList.Count - 1
                           ' Each include is resolved against the main blueprint's path. Includes
                           ' that come back Nothing are skipped, and the rest are appended so they
                           ' are generated in the same pass.
                           Dim cIncludeControl As cUIPanel = NorlanorScreen.GetIncludeControlConfig(strFileName, cMainContainer.IncludeList(i).FileName)
                           If (cIncludeControl IsNot Nothing) Then
                               cMainContainer.ControlList.Add(cIncludeControl)
                           End If
                       Next
                   End If

                   NorlanorScreen.GenerateUIControls(cMainContainer.ControlList, Me)
                   bResult = True
               End If
           End If
           If Not (bResult) Then
               GenerateDefaultControls()
           End If
           InitializeControls()
           RegisterControlEvents(Me, True)


           If (m_Panel Is Nothing) Then
               m_Panel = New Panel
           End If
           ' The loop runs backwards because each reparent removes the control from Me.Controls
           ' and shifts later indices, so a forward loop would skip controls. The panel is not yet
           ' a child here, so it is never moved into itself.
           For i As Integer = Me.Controls.Count - 1 To 0 Step -1
               Dim ctl As Control = Me.Controls(i)
               If (ctl.Parent Is Me) Then
                   ctl.Parent = Nothing
                   ctl.Parent = m_Panel
               End If
           Next

           ' The panel joins the form after RegisterControlEvents has run, so the panel itself
           ' gets no focus handlers, though the controls inside it do.
           m_Panel.Parent = Me

           Me.SuspendLayout()

           Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
           Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
           Me.AutoScroll = False

           Me.ResumeLayout(False)

           ThemeManager.SetControlThemeRecursive(Me)
           CultureManager.SetControlTextRecursive(Me)

       End Sub

#Region "Event Routers"

       Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
           ' Relies on m_bmpBuffer from OnStarting, which already holds the dimmed screen and the
           ' framed box.
           e.Graphics.DrawImage(m_bmpBuffer, 0, 0)
       End Sub

#End Region

#Region "Overridables"

       Protected Overridable Sub GenerateDefaultControls()
       End Sub

       Protected Overridable Sub InitializeControls()
       End Sub

       ''' <summary>
       ''' Because this is Overloads, not Overrides, only calls made through this type run
       ''' OnStarting. A call through a plain Form reference skips it.
       ''' </summary>
       Public Overloads Function ShowDialog() As DialogResult
           OnStarting()
           Return MyBase.ShowDialog()
       End Function

       Protected Sub OnStarting()
           m_brBorder.Color = ThemeManager.CurrentTheme.GetColor("border")
           m_brBorderFrame.Color = ThemeManager.CurrentTheme.GetColor("popup.border")
           m_brInterior.Color = ThemeManager.CurrentTheme.GetColor("popup.back")
           m_brBorderHiLite.Color = ThemeManager.CurrentTheme.GetColor("highlight")
           m_brBorderShadow.Color = ThemeManager.CurrentTheme.GetColor("shadow")

           If (m_bmpBuffer IsNot Nothing) Then
               m_bmpBuffer.Dispose()
               m_bmpBuffer = Nothing
           End If
           m_bmpBuffer = New Bitmap(Me.ClientRectangle.Width, Me.ClientRectangle.Height)
           Dim g As Graphics = Graphics.FromImage(m_bmpBuffer)
           Dim bmpBackground As Bitmap = Nothing

           Dim bmpScreen As Bitmap = NorlanorDraw.CaptureScreen(Me.RectangleToScreen(Me.ClientRectangle))
           g.DrawImage(bmpScreen, 0, 0)
           bmpScreen.Dispose()
           bmpScreen = Nothing

           ' A solid black bitmap the size of the client area is blended over the screen snapshot
           ' with 60 passed to DrawImageAlpha, darkening everything around the box.
           Dim bmpTemp As New Bitmap(Me.ClientRectangle.Width, Me.ClientRectangle.Height)
           Dim gTemp As Graphics = Graphics.FromImage(bmpTemp)
           gTemp.Clear(Color.Black)
           gTemp.Dispose()
           NorlanorDraw.DrawImageAlpha(g, bmpTemp, 0, 0, 60)
           bmpTemp.Dispose()

           Dim width As Integer = NorlanorDraw.ScaleCoordinate(m_dialogWidth)
           Dim height As Integer = NorlanorDraw.ScaleCoordinate(m_dialogHeight)
           ' Integer division centres the box: a 240-wide client and a scaled width of 200 give
           ' (240 - 200) \ 2 = 20. A box wider than the client gives a negative padding.
           Dim leftPadding As Integer = (Me.ClientRectangle.Width - width) \ 2
           Dim topPadding As Integer = (Me.ClientRectangle.Height - height) \ 2
           Dim frameWidth As Integer = NorlanorDraw.ScaleCoordinate(4)
           Dim borderWidth As Integer = NorlanorDraw.ScaleCoordinate(5)
           Dim indentWidth As Integer = NorlanorDraw.ScaleCoordinate(5)
           Dim shadowWidth As Integer = NorlanorDraw.ScaleCoordinate(9)
           Dim rectInterior As New Rectangle(leftPadding, topPadding, width, height)
           ' The border grows the interior by borderWidth on every side. The shadow grows that by
           ' shadowWidth, plus frameWidth more on the right and bottom. With scaled values 5, 9
           ' and 4 and an interior of (20, 60, 200, 200), the border is (15, 55, 210, 210) and the
           ' shadow is (6, 46, 232, 232).
           Dim rectMainBorder As New Rectangle(rectInterior.X - borderWidth, rectInterior.Y - borderWidth, rectInterior.Width + (borderWidth * 2), rectInterior.Height + (borderWidth * 2))
           Dim rectShadow As New Rectangle(rectMainBorder.X - shadowWidth, rectMainBorder.Y - shadowWidth, rectMainBorder.Width + (shadowWidth * 2) + frameWidth, rectMainBorder.Height + (shadowWidth * 2) + frameWidth)

           NorlanorDraw.FillRoundedRectangle3D(g, rectShadow, indentWidth, frameWidth, m_brBorder, m_brBorderFrame, m_brBorderHiLite, m_brBorderShadow)
           NorlanorDraw.FillRoundedRectangle(g, m_brInterior, rectMainBorder, borderWidth)
           g.Dispose()

           If (m_Panel Is Nothing) Then
               m_Panel = New Panel
               m_Panel.Parent = Me
           End If
           m_Panel.Bounds = rectInterior
           m_Panel.BackColor = m_brInterior.Color
       End Sub

#End Region

#Region "Workers"
       ''' <summary>
       ''' Recurses over the whole tree below c and skips the form itself. Handlers are removed
       ''' before they are added, so a repeated call with True never attaches them twice. With
       ''' False, it only detaches them and frees UIControlBase graphics buffers.
       ''' </summary>
       Private Sub RegisterControlEvents(ByVal c As Control, ByVal register As Boolean)
           If Not c Is Me Then
               RemoveHandler c.GotFocus, AddressOf Me.Control_GotFocus
               RemoveHandler c.LostFocus, AddressOf Me.Control_LostFocus
               If (register) Then
                   AddHandler c.GotFocus, AddressOf Me.Control_GotFocus
                   AddHandler c.LostFocus, AddressOf Me.Control_LostFocus
               End If
           End If
           If (register) Then
           Else
               If (TypeOf (c) Is UIControlBase) Then
                   CType(c, UIControlBase).DisposeGraphicsBuffers()
               End If
           End If
           For Each child As Control In c.Controls
               RegisterControlEvents(child, register)
           Next
       End Sub
#End Region

#Region "Handlers"
       ''' <summary>
       ''' An IExtendedFocusControl receives the previous control's TabIndex and that control's
       ''' IsMovingNext. A previous control without the interface counts as False, and with no
       ''' previous control the values are -99999 and True. m_prevFocusedControl is updated for
       ''' every wired control.
       ''' </summary>
       Private Sub Control_GotFocus(ByVal sender As Object, ByVal e As EventArgs)
           If (TypeOf (sender) Is IExtendedFocusControl) Then
               If (m_prevFocusedControl Is Nothing) Then
                   DirectCast(sender, IExtendedFocusControl).GotFocusEX(-99999, True)
               Else
                   Dim isMovingNext As Boolean = False
                   If (TypeOf (m_prevFocusedControl) Is IExtendedFocusControl) Then
                       isMovingNext = CType(m_prevFocusedControl, IExtendedFocusControl).IsMovingNext
                   End If
                   DirectCast(sender, IExtendedFocusControl).GotFocusEX(m_prevFocusedControl.TabIndex, isMovingNext)
               End If
           End If
           m_prevFocusedControl = CType(sender, Control)
       End Sub
       Private Sub Control_LostFocus(ByVal sender As Object, ByVal e As EventArgs)
       End Sub
#End Region

   End Class

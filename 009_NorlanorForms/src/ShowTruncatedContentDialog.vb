''' <summary>
''' A dialog that shows the full text of a truncated field in a read-only, word-wrapped element,
''' with an OK button below it. Callers set the shared TruncatedText before the default controls are
''' generated. GenerateDefaultControls sizes the dialog from the screen and from the measured text.
''' It then binds both panels to the dialog itself, so the element's PropertyName resolves against
''' this dialog. The constructor hooks field clicks on every nested UIPanel, and clicking OK or
''' Cancel sets DialogResult.
''' </summary>
Public Class ShowTruncatedContentDialog
    Inherits NorlanorDialogBase
    Private m_body As UIPanel
    Private m_actionBar As UIPanel
    ''' <summary>
    ''' Because the value is shared, there is one per process, and every new dialog shows the last
    ''' value set.
    ''' </summary>
    Private Shared s_truncatedText As String  'Shared so no need to create form instance.
    Public Shared Property TruncatedText() As String
        Get
            Return s_truncatedText
        End Get
        Set(ByVal value As String)
            s_truncatedText = value
        End Set
    End Property

    Public Sub New(ByVal ConfigFileName As String)
        MyBase.New(ConfigFileName)
        ' Also sets this dialog as the data source of each nested panel, so clicks on its fields
        ' reach Control_FieldClicked.
        Me.AddControlEventHandlers(Me)
    End Sub

    Private Sub AddControlEventHandlers(ByVal parentCtl As Control)
        Dim ctl As Control
        ' Recursion reaches panels at any depth. A panel that has child controls is both hooked
        ' and descended into.
        For Each ctl In parentCtl.Controls
            If TypeOf (ctl) Is UIPanel Then
                AddHandler CType(ctl, UIPanel).FieldClicked, AddressOf Control_FieldClicked
                CType(ctl, UIPanel).DataSource = Me
            End If
            If ctl.Controls.Count > 0 Then
                'Recurse
                AddControlEventHandlers(ctl)
            End If
        Next
    End Sub

    Protected Overrides Sub GenerateDefaultControls()
        MyBase.GenerateDefaultControls()
        ' Screen size is divided by the scale factor, so the thresholds below compare unscaled
        ' units.
        Dim screenWidth As Double = NorlanorCore.Instance.EnvironmentManager.ScreenWidth / NorlanorCore.Instance.EnvironmentManager.ScreenScaleFactor
        Dim screenHeight As Double = NorlanorCore.Instance.EnvironmentManager.ScreenHeight / NorlanorCore.Instance.EnvironmentManager.ScreenScaleFactor

        ' Example: an unscaled width of 320 gives CInt(240) = 240. A width of exactly 240 fails
        ' the test and gives 200.
        If screenWidth > 240 Then
            Me.DialogWidth = CInt(screenWidth * 0.75)
        Else
            Me.DialogWidth = CInt(screenWidth) - 40   '20 pixels on screen edge
        End If
        ' Example: a height of 320 gives 256, while a height of 240 gives 220.
        If screenHeight > 270 Then
            Me.DialogHeight = CInt(screenHeight * 0.8)
        Else
            Me.DialogHeight = CInt(screenHeight) - 20   '10 pixels on screen edge
        End If

        m_body = New UIPanel()
        m_body.TabIndex = 0
        ' The bottom 50 units are kept free for the action bar.
        m_body.Bounds = New Rectangle(0, 0, Me.DialogWidth, Me.DialogHeight - 50)
        m_body.BackColorSK = "popup.back"
        m_body.Parent = Me

        Dim fontDataText As Font = ThemeManager.CurrentTheme.GetFont("largebold")
        Dim DataElementHeight As Int32
        If fontDataText Is Nothing Then
            DataElementHeight = 40
        Else
            ' The text is measured at the template width less 6. If that height plus the 50-unit
            ' action bar is smaller than the screen height, the dialog height is set to fit the
            ' text exactly; otherwise the screen-based height stays. Example: text 100 high on a
            ' screen 300 high gives a dialog 150 high. Without the largebold font a fixed 40 is
            ' used.
            DataElementHeight = NorlanorDraw.GetWrappedTextHeight(s_truncatedText, fontDataText, m_body.DataTemplate.Width - 6, Nothing)
            If DataElementHeight + 50 < screenHeight Then
                'set height to fit text
                Me.DialogHeight = DataElementHeight + 50
            End If
        End If
        ' Set again because DialogHeight may have changed above.
        m_body.Bounds = New Rectangle(0, 0, Me.DialogWidth, Me.DialogHeight - 50)

        'Data element on body data template
        Dim uie As New DataElement()
        uie.Bounds = New Rectangle(0, 0, m_body.DataTemplate.Width - 4, DataElementHeight)
        uie.Padding = New Padding(2, 2, 0, 0)
        uie.ContentAlignment = Alignment.MidLeft
        uie.TabIndex = 1
        uie.IsSelectable = False
        uie.IsEditable = False
        uie.BorderStyle = Border.None
        uie.WordWrap = True
        ' Names the TruncatedText property of the data source, which is set to this dialog below.
        uie.PropertyName = "TruncatedText"
        uie.FontSK = "largebold"
        m_body.DataTemplate.Fields.Add(uie)
        m_body.DataSource = Me

        'ActionBar
        m_actionBar = New UIPanel()
        m_actionBar.TabIndex = 1
        m_actionBar.Bounds = New Rectangle(0, Me.DialogHeight - 50, Me.DialogWidth, 50)
        m_actionBar.BackColorSK = "popup.back"

        Dim btn As New ButtonElement()
        btn.TabIndex = 1
        btn.Name = "OK"
        ' The button ends 10 units from the right edge. Its Name is what Control_FieldClicked
        ' matches.
        btn.Bounds = New Rectangle(Me.DialogWidth - 100, 4, 90, 44)
        btn.TextRK = "system.ok"
        m_actionBar.DataTemplate.Fields.Add(btn)
        m_actionBar.DataSource = Me

        m_actionBar.Parent = Me

    End Sub

    Private Sub Control_FieldClicked(ByVal sender As Object, ByVal e As FieldClickedEventArgs)
        ' Names are compared in upper case, so the match ignores case. Any other field name is
        ' ignored.
        Select Case e.Field.Name.ToUpper()
            Case "OK"
                'Ok button clicked
                OnOKClick()
            Case "CANCEL"
                'Cancel button clicked
                OnCancelClick()
        End Select
    End Sub
    Private Sub OnOKClick()
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub
    Private Sub OnCancelClick()
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub
End Class

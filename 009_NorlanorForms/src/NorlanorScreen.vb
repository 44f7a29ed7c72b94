' Builds a full-screen form from an XML blueprint, binds its generated controls to data, and runs
' it as one step of a workflow. The shared factory CreateInstanceWithConfig resolves a screen
' class by name, constructs it with the blueprint path and caches it. Start then binds data, shows
' the screen and retires the previous current screen. User input rises from list and panel
' controls as a state string, optionally gated by validation, and SetState stores it and raises
' JobDone to hand control back to the workflow. All screens share one soft input panel (SIP) and
' one full-screen editor, shown through ShowSip and watched by timers, while theme and culture
' changes are applied when a screen is next activated.
Imports Norlanor.Workflow
Imports System.Windows.Forms
Imports Norlanor.Util
Imports System.Drawing
Imports System.IO
Imports Norlanor.Forms.Config

''' <summary>
''' Acts as the workflow job and the step at once. State holds the outcome the user chose, and the
''' extended attributes expose the screen's data objects and controls by name.
''' </summary>
Public Class NorlanorScreen
    Inherits Form
    Implements IJob, IStep, IExtendedAttributeSupporter, ICultureUser, IThemeUser

    ''' <summary>
    ''' Logger category for the data-binding messages written by InitializeDataBlueprintControls.
    ''' </summary>
    Private Const LOGGER_NAME As String = "Norlanor.Forms"

    ''' <summary>
    ''' Screens created by the factory, keyed by the upper-cased class name and blueprint file name.
    ''' An entry stays until the screen is replaced without CacheScreen or the application closes.
    ''' </summary>
    Private Shared s_screenCache As Dictionary(Of String, IJob)
    ''' <summary>
    ''' Parsed include panels keyed by the upper-cased include file name only, so the same name in
    ''' different blueprint folders resolves to whichever was loaded first.
    ''' </summary>
    Private Shared s_includeCache As Dictionary(Of String, cUIPanel)
    ''' <summary>
    ''' Screen most recently started; Start hides or disposes it when another screen takes over.
    ''' </summary>
    Friend Shared s_currentForm As NorlanorScreen
    ''' <summary>
    ''' Makes sure the shared application-closing handler is attached once for all instances.
    ''' </summary>
    Private Shared s_HasAppClosingEventHandler As Boolean

    ''' <summary>
    ''' One soft input panel shared by every screen, created by ShowSip on first use.
    ''' </summary>
    Protected Shared s_SIP As NorlanorSip
    Protected Shared s_SIPFullScreen As NorlanorSipFull
    Protected Shared s_SIPBounds As Rectangle

    ''' <summary>
    ''' Shared by all screens and cleared at the start of each validation pass.
    ''' </summary>
    Private Shared s_validationResults As ValidationResultCollection

    Private m_configFilePath As String
    Private m_cacheScreen As Boolean
    Private m_ScreenCacheID As String
    Private m_textRK As String
    Protected m_configWidth As Integer
    Protected m_configHeight As Integer

    Private m_stepName As String
    Private m_stepID As String

    Private m_state As String

    ''' <summary>
    ''' Extended attributes by name, compared without regard to case, so "Name" and "NAME" address
    ''' the same entry.
    ''' </summary>
    Private m_htDataObjects As Hashtable

    Private m_isThemeDirty As Boolean
    Private m_isCultureDirty As Boolean

    ''' <summary>
    ''' Last control that received focus, handed to the next focused control so it knows where focus
    ''' came from.
    ''' </summary>
    Private m_prevFocusedControl As Control

    ''' <summary>
    ''' Controls built from the blueprint whose top-level control was this screen, used later for
    ''' data binding.
    ''' </summary>
    Protected m_BlueprintControls As List(Of Control)

    ''' <summary>
    ''' Control that last requested the SIP, kept so its edit can be ended when the SIP closes.
    ''' </summary>
    Private _lastSIPSender As Object
    Private _lastSIPArgs As ShowSipEventArgs
    ''' <summary>
    ''' Last visibility seen by OnSIPVisibleChanged, so relayout happens only when it changes.
    ''' </summary>
    Private _isSIPVisible As Boolean

    Private m_SIPResizeControls As Dictionary(Of String, Integer)

    ''' <summary>
    ''' The SIP check fires once, 200 ms after the SIP is toggled; the alert check polls every 2 s
    ''' while the screen is active.
    ''' </summary>
    Private m_tmrCheckManualSIPClose As Timer
    Private m_tmrCheckActiveAlerts As Timer

    Private m_ignoreAlerts As Boolean

    Private m_controlNameIndex As Integer

    Private m_easGUID As Guid

#Region "Properties"

    ''' <summary>
    ''' Created on first access and never replaced, so callers may keep the reference.
    ''' </summary>
    Public Shared ReadOnly Property ValidationResults() As ValidationResultCollection
        Get
            If s_validationResults Is Nothing Then
                s_validationResults = New ValidationResultCollection
            End If
            Return s_validationResults
        End Get
    End Property

    Public Property FormBlueprintFile() As String
        Get
            Return m_configFilePath
        End Get
        Set(ByVal value As String)
            m_configFilePath = value
        End Set
    End Property

    Public Property CacheScreen() As Boolean
        Get
            Return m_cacheScreen
        End Get
        Set(ByVal value As Boolean)
            m_cacheScreen = value
        End Set
    End Property

    Public Property TextRK() As String
        Get
            Return m_textRK
        End Get
        Set(ByVal value As String)
            m_textRK = value
        End Set
    End Property

    Public Property State() As String Implements IStep.State
        Get
            Return m_state
        End Get
        Set(ByVal value As String)
            m_state = value
        End Set
    End Property

    Public Property StepID() As String Implements IStep.StepID
        Get
            Return m_stepID
        End Get
        Set(ByVal value As String)
            m_stepID = value
        End Set
    End Property

    Public Property StepName() As String Implements IStep.StepName
        Get
            Return m_stepName
        End Get
        Set(ByVal value As String)
            m_stepName = value
        End Set
    End Property

    Public Property IgnoreAlerts() As Boolean
        Get
            Return m_ignoreAlerts
        End Get
        Set(ByVal value As Boolean)
            m_ignoreAlerts = value
            ' Takes effect on the alert timer at once; setting False also starts polling even
            ' while the screen is not active.
            If Not m_tmrCheckActiveAlerts Is Nothing Then m_tmrCheckActiveAlerts.Enabled = Not m_ignoreAlerts
        End Set
    End Property

    Public Property EASGUID() As Guid Implements IExtendedAttributeSupporter.EASGUID
        Get
            Return m_easGUID
        End Get
        Set(ByVal value As Guid)
            m_easGUID = value
        End Set
    End Property

#End Region


#Region "Events"

    <CLSCompliant(False)> _
    Public Event JobDone As StepDoneHandler Implements IJob.JobDone

#End Region


#Region "Constuctor/Deconstructor"

    ''' <summary>
    ''' Builds the form in a fixed order: window setup, controls from the blueprint, the subclass's
    ''' InitializeControls, event wiring and timers, then theme and culture. Layout stays suspended
    ''' throughout so controls are placed once.
    ''' </summary>
    Public Sub New(ByVal configFilePath As String)

        m_configFilePath = configFilePath

        SuspendLayout()

        ' The handler is shared, so only the first screen attaches it; it disposes all cached
        ' screens on shutdown.
        If Not s_HasAppClosingEventHandler Then
            AddHandler NorlanorCore.Instance.ApplicationClosing, AddressOf NorlanorCore_ApplicationClosing
            s_HasAppClosingEventHandler = True
        End If

        ' Basic form setup
        MinimizeBox = False
        MaximizeBox = False
        ControlBox = False


        ' Setup the default screen size
        FormBorderStyle = Windows.Forms.FormBorderStyle.None
        WindowState = FormWindowState.Maximized
        ' Windows CE shows a maximized form over the whole screen; X11 without a window manager
        ' does not, so the form is also placed there.
        StartPosition = FormStartPosition.Manual
        Bounds = Screen.PrimaryScreen.Bounds

        ' Case-insensitive keys, so attribute lookups by control name ignore case.
        m_htDataObjects = New Hashtable(StringComparer.InvariantCultureIgnoreCase)

        m_BlueprintControls = New List(Of Control)

        ' Without a blueprint file, only InitializeControls builds the screen.
        If File.Exists(m_configFilePath) Then
            Dim c As cForm = XMLUtil.FromXMLFile(Of cForm)(m_configFilePath)

            ' Include panels are appended after the form's own controls, so they are created last;
            ' an include that fails to load is skipped.
            If Not c.IncludeList Is Nothing Then
                For I As Integer = 0 To c.IncludeList.Count - 1
                    Dim ic As cUIPanel = GetIncludeControlConfig(m_configFilePath, c.IncludeList.Item(I).FileName)
                    If Not ic Is Nothing Then
                        c.ControlList.Add(ic)
                    End If
                Next
            End If

            ApplyConfig(c)
        End If

        InitializeControls()

        ' This seems to solve a failure of the systems scaling factor in some cases...
        AutoScaleDimensions = New Drawing.SizeF(96.0!, 96.0!)
        AutoScaleMode = Windows.Forms.AutoScaleMode.Dpi
        AutoScroll = False

        ResumeLayout(False)

        ' Wired after the control tree exists, because RegisterControlEvents walks the children
        ' present at the time of the call.
        RegisterFrameworkManagerEvents(True)
        RegisterControlEvents(Me, True)

        ' Watchdog for the SIP (user manually closed it)
        m_tmrCheckManualSIPClose = New Timer
        ' Created disabled; SIP_EnabledChanged starts it and its Tick stops it again.
        m_tmrCheckManualSIPClose.Interval = 200
        AddHandler m_tmrCheckManualSIPClose.Tick, AddressOf m_tmrCheckManualSIPClose_Tick

        ' Not enabled here; OnActivated starts it unless IgnoreAlerts is set.
        m_tmrCheckActiveAlerts = New Timer
        If Not m_tmrCheckActiveAlerts Is Nothing Then
            m_tmrCheckActiveAlerts.Interval = 2000
            AddHandler m_tmrCheckActiveAlerts.Tick, AddressOf m_tmrCheckActiveAlerts_Tick
        End If

        ' Supports Theming and localizations
        m_isCultureDirty = True
        ' Both flags are set so that the checks below apply theme and culture text to the newly
        ' built controls.
        m_isThemeDirty = True
        CheckForNewCulture()
        CheckForNewTheme()
    End Sub

    ''' <summary>
    ''' Detaches every handler this screen added, including the one on the shared SIP, and releases
    ''' the timers and the attribute table. The base Dispose runs in Finally even when that cleanup
    ''' throws.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then

                RegisterControlEvents(Me, False)
                RegisterFrameworkManagerEvents(False)

                If Not s_SIP Is Nothing Then
                    RemoveHandler s_SIP.EnabledChanged, AddressOf SIP_EnabledChanged
                    ' The SIP is shared, so disposing any screen also closes it.
                    s_SIP.Enabled = False
                End If

                If Not m_tmrCheckManualSIPClose Is Nothing Then
                    m_tmrCheckManualSIPClose.Enabled = False
                    RemoveHandler m_tmrCheckManualSIPClose.Tick, AddressOf m_tmrCheckManualSIPClose_Tick
                    m_tmrCheckManualSIPClose.Dispose()
                    m_tmrCheckManualSIPClose = Nothing
                End If

                If Not m_tmrCheckActiveAlerts Is Nothing Then
                    m_tmrCheckActiveAlerts.Enabled = False
                    RemoveHandler m_tmrCheckActiveAlerts.Tick, AddressOf m_tmrCheckActiveAlerts_Tick
                    m_tmrCheckActiveAlerts.Dispose()
                    m_tmrCheckActiveAlerts = Nothing
                End If

                If Not m_htDataObjects Is Nothing Then
                    m_htDataObjects.Clear()
                    m_htDataObjects = Nothing
                End If
            End If
        Catch ex As Exception
            If Not disposing Then
                Throw New Exception("Error in NorlanorScreen.Dispose - See Inner Exception.", ex)
            Else
                Throw
            End If
        Finally
            MyBase.Dispose(disposing)
            If Not disposing Then
                GC.SuppressFinalize(Me)
            End If
            GC.Collect()
        End Try
    End Sub

    ''' <summary>
    ''' Control handlers are attached again on each activation because OnDeactivate removes them.
    ''' Any theme or culture change made while the screen was hidden is applied here, after a SIP
    ''' left open by another screen has been closed.
    ''' </summary>
    Protected Overrides Sub OnActivated(ByVal e As System.EventArgs)
        HideUnusedSip()

        CheckForNewCulture()
        CheckForNewTheme()

        If Not m_tmrCheckActiveAlerts Is Nothing AndAlso Not m_ignoreAlerts Then
            m_tmrCheckActiveAlerts.Enabled = True
        End If

        RegisterControlEvents(Me, True)

        MyBase.OnActivated(e)
    End Sub

    ''' <summary>
    ''' Detaching here keeps a hidden cached screen from reacting to focus, SIP and click events,
    ''' and lets its controls drop their drawing buffers.
    ''' </summary>
    Protected Overrides Sub OnDeactivate(ByVal e As System.EventArgs)
        RegisterControlEvents(Me, False)

        If Not m_tmrCheckActiveAlerts Is Nothing Then m_tmrCheckActiveAlerts.Enabled = False
        MyBase.OnDeactivate(e)
    End Sub

#End Region

#Region "Form Overrides"

    ''' <summary>
    ''' Refreshes the form and then every descendant control, depth first.
    ''' </summary>
    Public Overrides Sub Refresh()
        MyBase.Refresh()
        RecursiveRefresh(Me)
    End Sub

    Private Sub RecursiveRefresh(ByVal parent As Control)
        Try
            Dim ctl As Control
            For Each ctl In parent.Controls
                ctl.Refresh()
                RecursiveRefresh(ctl)
            Next ctl
        Finally

        End Try
    End Sub

#End Region

#Region "Event Handlers"

    ''' <summary>
    ''' Disposes every cached screen, which assumes each cached IJob is IDisposable. The factory
    ''' only stores NorlanorScreen instances.
    ''' </summary>
    Private Shared Sub NorlanorCore_ApplicationClosing(ByVal sender As Object, ByVal e As EventArgs)
        If Not s_screenCache Is Nothing Then
            For Each s As KeyValuePair(Of String, IJob) In s_screenCache
                DirectCast(s.Value, IDisposable).Dispose()
            Next
            s_screenCache.Clear()
        End If

        If Not s_includeCache Is Nothing Then s_includeCache.Clear()

        RemoveHandler NorlanorCore.Instance.ApplicationClosing, AddressOf NorlanorCore_ApplicationClosing
    End Sub

    ''' <summary>
    ''' Only marks the theme dirty; CheckForNewTheme does the work on the next activation.
    ''' </summary>
    Private Sub ThemeManager_ThemeChanged()
        m_isThemeDirty = True
    End Sub

    Private Sub CultureManager_CultureChanged()
        m_isCultureDirty = True
    End Sub

    ''' <summary>
    ''' Tells an IExtendedFocusControl where focus came from: the previous control's TabIndex and
    ''' whether it was moving forward. With no previous control it receives -99999 and forward.
    ''' Every control that gains focus becomes the previous one, whatever its type.
    ''' </summary>
    Private Sub Control_GotFocus(ByVal sender As Object, ByVal e As EventArgs)
        If TypeOf sender Is IExtendedFocusControl Then
            If Not m_prevFocusedControl Is Nothing Then
                Dim isTabForward As Boolean = False
                If TypeOf m_prevFocusedControl Is IExtendedFocusControl Then
                    isTabForward = DirectCast(m_prevFocusedControl, IExtendedFocusControl).IsMovingNext
                End If
                DirectCast(sender, IExtendedFocusControl).GotFocusEX(m_prevFocusedControl.TabIndex, isTabForward)
            Else
                DirectCast(sender, IExtendedFocusControl).GotFocusEX(-99999, True)
            End If
        End If

        m_prevFocusedControl = DirectCast(sender, Control)
    End Sub

    Private Sub Control_LostFocus(ByVal sender As Object, ByVal e As EventArgs)
    End Sub

    ''' <summary>
    ''' Passes the clicked field's state and validation flag up to the screen.
    ''' </summary>
    Private Sub UIControl_FieldClicked(ByVal sender As Object, ByVal e As FieldClickedEventArgs)
        UIControl_BubbleUpState(e.Field.State, e.Field.StateCausesValidation)
    End Sub

    Private Sub UIControl_RowClicked(ByVal sender As Object, ByVal e As RowClickedEventArgs)
        Dim l As UIList = DirectCast(sender, UIList)
        UIControl_BubbleUpState(l.State, l.StateCausesValidation)
    End Sub

    ''' <summary>
    ''' A null or empty state does nothing. Otherwise, when the source asks for validation, the
    ''' state is set only if ValidateControls returns True; a state such as "Next" from a field with
    ''' validation on and one failing control first shows the validation dialog.
    ''' </summary>
    Private Sub UIControl_BubbleUpState(ByVal state As String, ByVal stateCausesValidation As Boolean)
        If Not String.IsNullOrEmpty(state) Then
            Dim result As Boolean = True

            If stateCausesValidation Then
                result = ValidateControls()
            End If

            If result Then
                SetState(state)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Disables itself first, so it acts as a single delayed call.
    ''' </summary>
    Private Sub m_tmrCheckManualSIPClose_Tick(ByVal sender As Object, ByVal e As EventArgs)
        m_tmrCheckManualSIPClose.Enabled = False
        OnSIPVisibleChanged()
    End Sub

    ''' <summary>
    ''' Acts only when no alert is current. The first interrupt-pending alert is removed from the
    ''' pending list, made current and its state set, which raises JobDone so the workflow can route
    ''' to the alert.
    ''' </summary>
    Private Sub m_tmrCheckActiveAlerts_Tick(ByVal sender As Object, ByVal e As EventArgs)
        If NorlanorCore.Instance.AlertManager.CurrentAlert Is Nothing AndAlso _
            NorlanorCore.Instance.AlertManager.InterruptPendingAlerts.Count > 0 Then

            ' Show the alert...
            Dim a As Alert = NorlanorCore.Instance.AlertManager.InterruptPendingAlerts(0)

            NorlanorCore.Instance.AlertManager.RemoveAlertById(a.Id)
            NorlanorCore.Instance.AlertManager.CurrentAlert = a
            SetState(a.State)
        End If
    End Sub

    Private Sub SIP_EnabledChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' Make sure we use a timer.  Otherwise the handles will try to process twice!
        m_tmrCheckManualSIPClose.Enabled = True
    End Sub

#End Region

    ''' <summary>
    ''' When the SIP is now closed, ends the pending edit on the control that opened it, then relays
    ''' out only if visibility actually changed. A UIEditingTextBox edits inside a panel or list, so
    ''' its parent receives OnEditEnd.
    ''' </summary>
    Private Sub OnSIPVisibleChanged()
        Dim isSIPVisible As Boolean = False

        If Norlanor.Forms.NorlanorScreen.s_SIP Is Nothing OrElse _
            Not Norlanor.Forms.NorlanorScreen.s_SIP.Enabled Then

            isSIPVisible = False
        Else
            isSIPVisible = True
        End If

        ' HideSip clears the sender beforehand, so closing through HideSip skips this edit-end
        ' step.
        If Not isSIPVisible AndAlso Not _lastSIPSender Is Nothing Then

            Dim ctl As Control
            If TypeOf _lastSIPSender Is UIEditingTextBox Then
                ctl = DirectCast(_lastSIPSender, Control).Parent
            Else
                ctl = DirectCast(_lastSIPSender, Control)
            End If

            If TypeOf ctl Is UIPanel Then
                DirectCast(ctl, UIPanel).OnEditEnd()
            ElseIf TypeOf ctl Is UIList Then
                ' Acount for UIList...
                DirectCast(ctl, UIList).OnEditEnd()
            End If
        End If

        If isSIPVisible = _isSIPVisible Then Exit Sub

        _isSIPVisible = isSIPVisible

        SuspendLayout()

        ResizeForSip(Me)

        ResumeLayout(True)
    End Sub

    Private Sub ResizeForSip(ByVal ParentCtl As Control)

    End Sub

    ''' <summary>
    ''' Full-screen editing uses a separate shared dialog, bypasses the SIP and leaves the last
    ''' sender unchanged. Otherwise the shared SIP is created on first use with bounds from
    ''' ResetSipBounds and configured for the requested type. It is enabled last, so the
    ''' EnabledChanged handler sees the finished setup.
    ''' </summary>
    Protected Sub ShowSip(ByVal sender As Object, ByVal e As ShowSipEventArgs)
        If e.EditFullScreen Then
            If s_SIPFullScreen Is Nothing Then
                s_SIPFullScreen = New NorlanorSipFull()
            End If
            s_SIPFullScreen.Args = e
            s_SIPFullScreen.Show()
            Exit Sub
        End If

        _lastSIPSender = sender
        _lastSIPArgs = e

        If s_SIP Is Nothing Then
            s_SIP = New NorlanorSip
            ResetSipBounds()
            s_SIP.Bounds = s_SIPBounds
        End If

        ' Removing before adding keeps this screen subscribed once, however often the SIP is
        ' shown.
        RemoveHandler s_SIP.EnabledChanged, AddressOf SIP_EnabledChanged
        AddHandler s_SIP.EnabledChanged, AddressOf SIP_EnabledChanged

        s_SIP.SipType = e.SipType

        Select Case e.SipType
            Case SipType.ShowDate, SipType.ShowTime, SipType.ShowDateTime
                ' Date and time modes require the sender to be a UIEditingTextBox whose Tag
                ' converts to a Date; CDate throws otherwise.
                Dim dt As UIEditingTextBox = DirectCast(sender, UIEditingTextBox)
                s_SIP.DateFormatString = e.DateFormatString
                s_SIP.LinkedDateControl = dt
                s_SIP.SelectedDate = CDate(dt.Tag)
            Case SipType.ShowSignature, SipType.ShowSignatureReadOnly
                s_SIP.AutoClearInvalidSignature = e.AutoClearSignature
                s_SIP.SignatureDataSource = e.SignatureDataSource
                s_SIP.SignaturePropertyName = e.SignaturePropertyName
                s_SIP.LinkedSignatureControl = DirectCast(sender, Control)
        End Select
        s_SIP.Enabled = True
    End Sub

    ''' <summary>
    ''' Clears the remembered sender before disabling the SIP, so the visibility check that follows
    ''' does not end the edit again.
    ''' </summary>
    Protected Sub HideSip(ByVal sender As Object)
        _lastSIPSender = Nothing
        _lastSIPArgs = Nothing

        If s_SIP Is Nothing Then Exit Sub
        s_SIP.Enabled = False
    End Sub

    ''' <summary>
    ''' Called on activation; any exception while hiding is ignored so activation carries on.
    ''' </summary>
    Protected Sub HideUnusedSip()
        Try
            If Not s_SIP Is Nothing Then
                s_SIP.Enabled = False
            End If
            If Not s_SIPFullScreen Is Nothing AndAlso s_SIPFullScreen.Visible Then
                s_SIPFullScreen.Hide()
            End If
        Catch
        End Try
    End Sub

#Region "Validation"

    ''' <summary>
    ''' Clears the shared results and validates the whole tree. On failure the dialog decides: the
    ''' function returns True when the dialog closes with any result other than OK.
    ''' </summary>
    Private Function ValidateControls() As Boolean
        ValidationResults.Clear()

        Dim result As Boolean = ValidateControlsRecursive(Me)

        If Not result Then
            result = ShowValidationResults()
        End If

        Return result
    End Function

    ''' <summary>
    ''' Validates children before the control itself and keeps going after a failure, so every
    ''' failing control adds its results to the shared collection in one pass.
    ''' </summary>
    Private Function ValidateControlsRecursive(ByVal ctl As Control) As Boolean
        Dim result As Boolean = True

        If ctl.Controls.Count > 0 Then
            Dim ctl2 As Control
            For Each ctl2 In ctl.Controls
                If Not ValidateControlsRecursive(ctl2) Then
                    result = False
                End If
            Next ctl2
        End If

        If TypeOf ctl Is IValidatableControl Then
            If Not CType(ctl, IValidatableControl).Validate() Then
                result = False
                ValidationResults.AppendCollection(CType(ctl, IValidatableControl).ValidationResults)
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' Shows the modal dialog built from the named blueprint and disposes it before returning.
    ''' </summary>
    Private Function ShowValidationResults() As Boolean
        Dim d As New ValidationDialog("Norlanor_ValidationDialog.fbp")
        d.ValidationResults = ValidationResults
        Dim result As DialogResult = d.ShowDialog()
        d.Dispose()

        Return result <> DialogResult.OK
    End Function

#End Region

#Region "Helper Methods"

    ''' <summary>
    ''' Removes before adding, so repeated calls never subscribe twice to the shared managers; with
    ''' False it only detaches.
    ''' </summary>
    Private Sub RegisterFrameworkManagerEvents(ByVal register As Boolean)
        RemoveHandler CultureManager.CultureChanged, AddressOf CultureManager_CultureChanged
        RemoveHandler ThemeManager.ThemeChanged, AddressOf ThemeManager_ThemeChanged

        If register Then
            AddHandler CultureManager.CultureChanged, AddressOf CultureManager_CultureChanged
            AddHandler ThemeManager.ThemeChanged, AddressOf ThemeManager_ThemeChanged
        End If
    End Sub

    ''' <summary>
    ''' Walks the whole control tree, detaching each handler first and adding it again when register
    ''' is True. Calls from both the constructor and every activation therefore leave one
    ''' subscription per event. The form itself gets no focus handlers, only its descendants do.
    ''' </summary>
    Private Sub RegisterControlEvents(ByVal c As Control, ByVal register As Boolean)
        If Not c Is Me Then

            RemoveHandler c.GotFocus, AddressOf Control_GotFocus
            RemoveHandler c.LostFocus, AddressOf Control_LostFocus

            If register Then
                AddHandler c.GotFocus, AddressOf Control_GotFocus
                AddHandler c.LostFocus, AddressOf Control_LostFocus
            End If

        End If

        If TypeOf c Is IAutoSipEnabled Then
            Dim sc As IAutoSipEnabled = DirectCast(c, IAutoSipEnabled)
            RemoveHandler sc.ShowSip, AddressOf ShowSip
            RemoveHandler sc.HideSip, AddressOf HideSip
            If register Then
                AddHandler sc.ShowSip, AddressOf ShowSip
                AddHandler sc.HideSip, AddressOf HideSip
            End If
        End If

        If TypeOf c Is UIList Then
            Dim ui As UIList = DirectCast(c, UIList)
            RemoveHandler ui.FieldClicked, AddressOf UIControl_FieldClicked
            RemoveHandler ui.RowClicked, AddressOf UIControl_RowClicked
            If register Then
                AddHandler ui.FieldClicked, AddressOf UIControl_FieldClicked
                AddHandler ui.RowClicked, AddressOf UIControl_RowClicked
            End If
        ElseIf TypeOf c Is UIPanel Then
            Dim ui As UIPanel = DirectCast(c, UIPanel)
            RemoveHandler ui.FieldClicked, AddressOf UIControl_FieldClicked
            If register Then
                AddHandler ui.FieldClicked, AddressOf UIControl_FieldClicked
            End If
        End If

        If TypeOf c Is IShowTruncatedContent Then
            Dim sc As IShowTruncatedContent = DirectCast(c, IShowTruncatedContent)
            RemoveHandler sc.ShowContentBubble, AddressOf ShowContentBubble
            If register Then
                AddHandler sc.ShowContentBubble, AddressOf ShowContentBubble
            End If
        End If

        ' Reset double buffering variables if control is being deactivated...
        If Not register Then
            If TypeOf c Is UIControlBase Then DirectCast(c, UIControlBase).DisposeGraphicsBuffers()
        End If

        Dim ctl As Control
        For Each ctl In c.Controls
            RegisterControlEvents(ctl, register)
        Next ctl

    End Sub

    ''' <summary>
    ''' The flag is cleared before applying, so a theme change raised during the apply marks the
    ''' screen dirty again.
    ''' </summary>
    Private Sub CheckForNewTheme()
        If m_isThemeDirty Then
            m_isThemeDirty = False
            ThemeManager.SetControlThemeRecursive(Me)
        End If
    End Sub

    ''' <summary>
    ''' Same pattern as CheckForNewTheme, for the localized text of the controls.
    ''' </summary>
    Private Sub CheckForNewCulture()
        If m_isCultureDirty Then
            m_isCultureDirty = False
            CultureManager.SetControlTextRecursive(Me)
        End If
    End Sub

    ''' <summary>
    ''' Copies the name, title key, caching choice and configured size from the blueprint, then
    ''' builds its controls under this form. An empty name or title key keeps the current value.
    ''' </summary>
    Private Sub ApplyConfig(ByVal config As cForm)
        If Not String.IsNullOrEmpty(config.Name) Then Name = config.Name

        If Not String.IsNullOrEmpty(config.TextRK) Then TextRK = config.TextRK
        m_cacheScreen = config.CacheForm

        m_configHeight = config.Height
        m_configWidth = config.Width

        GenerateUIControls(config.ControlList, Me)
    End Sub

    ''' <summary>
    ''' Controls are added to m_BlueprintControls only if their top-level control is already a
    ''' NorlanorScreen when reached. Each parent is set before its children are built, so a whole
    ''' subtree is registered when the outermost parent is on the screen. Nothing is registered
    ''' if the root parent is not yet on a screen.
    ''' </summary>
    Public Shared Sub GenerateUIControls(ByVal controlList As List(Of cUIControlBase), ByVal Parent As Control)
        If controlList Is Nothing Then Exit Sub

        For I As Integer = 0 To controlList.Count - 1
            ' Each control gets its parent before its children are built, so descendants can reach
            ' this screen through TopLevelControl.
            Dim c As UIControlBase = controlList(I).ToControl()
            c.Parent = Parent
            GenerateUIControls(controlList(I).ControlList, c)

            ' A tab control gets its pages from TabPageList; each page is configured and added
            ' before its own controls are built into it.
            If TypeOf controlList(I) Is cUITab Then
                With DirectCast(controlList(I), cUITab)
                    For Each p As cUITabPage In .TabPageList
                        Dim t As New UITabPage
                        t.ApplyConfig(p)
                        DirectCast(c, UITab).AddTab(t) 'Hook into Fix in CF3.5 UITab
                        GenerateUIControls(p.ControlList, t)
                    Next
                End With
            End If

            ' If the control is contained in the design form, register the control so we can DataBind it later...
            If Not TypeOf c.TopLevelControl Is NorlanorScreen Then Continue For
            DirectCast(CType(c.TopLevelControl, NorlanorScreen).m_BlueprintControls, List(Of Control)).Add(CType(c, Control))
        Next I
    End Sub

    ''' <summary>
    ''' Places the SIP along the bottom edge at full screen width with a scaled height. For example,
    ''' on a 480x640 screen with scaled height H the bounds are (0, 640-H, 480, H). s_SIPTop takes
    ''' the same Y.
    ''' </summary>
    Protected Overridable Sub ResetSipBounds()
        s_SIPBounds = New Rectangle( _
                            0, _
                            Screen.PrimaryScreen.Bounds.Height - NorlanorDraw.ScaleCoordinate(106), _
                            Screen.PrimaryScreen.Bounds.Width, _
                            NorlanorDraw.ScaleCoordinate(106))
        s_SIPTop = s_SIPBounds.Y
    End Sub

    ''' <summary>
    ''' Binds each registered control by reading its DataSourcePropertyName as a property of this
    ''' screen. A UIPanel with no name, or with "Form", binds to the screen itself. A UIList needs
    ''' an IList and a UIPrintPreview a PrintReportHeader. A missing or wrongly typed source is only
    ''' logged and leaves the control unbound.
    ''' </summary>
    Private Sub InitializeDataBlueprintControls()
        For Each c As Control In m_BlueprintControls
            If TypeOf c Is IDataBoundControl Then
                Dim dataSourcePropertyName As String = DirectCast(c, IDataBoundControl).DataSourcePropertyName

                If TypeOf c Is UIPanel Then

                    If String.IsNullOrEmpty(dataSourcePropertyName) OrElse dataSourcePropertyName.Equals("Form", StringComparison.InvariantCultureIgnoreCase) Then
                        If String.IsNullOrEmpty(dataSourcePropertyName) Then
                            LogManager.LogFormat(LogLevel.Debug, LOGGER_NAME, "Screen {0}, UIPanel {1} : No DataSourcePropertyName specified, defaulting to Form.", _
                                                     Name, _
                                                     c.Name)
                        End If
                        DirectCast(c, UIPanel).DataSource = Me
                    Else

                        Dim dso As Object = PropertyUtil.GetPropertyValue(Me, dataSourcePropertyName)

                        DirectCast(c, UIPanel).DataSource = dso
                        If dso Is Nothing Then
                            LogManager.LogFormat(LogLevel.WARN, LOGGER_NAME, "Screen {0}, UIPanel {1} : Could not find DataSourcePropertyName {2}", _
                                                     Name, _
                                                     c.Name, _
                                                     dataSourcePropertyName)
                        End If

                    End If

                ElseIf TypeOf c Is UIList Then

                    If String.IsNullOrEmpty(dataSourcePropertyName) Then

                        LogManager.LogFormat(LogLevel.WARN, LOGGER_NAME, "Screen {0}, UIList {1} : No DataSourcePropertyName specified. List will be empty.", _
                                                 Name, _
                                                 c.Name)

                    Else

                        Dim ds As Object = PropertyUtil.GetPropertyValue(Me, dataSourcePropertyName)
                        If ds Is Nothing Then

                            LogManager.LogFormat(LogLevel.WARN, LOGGER_NAME, "Screen {0}, UIList {1} : Could not find DataSourcePropertyName {2}", _
                                                     Name, _
                                                     c.Name, _
                                                     dataSourcePropertyName)

                        ElseIf Not TypeOf ds Is IList Then

                            LogManager.LogFormat(LogLevel.WARN, LOGGER_NAME, "Screen {0}, UIList {1} : DataSourcePropertyName {2} does not implement IList.", _
                                                     Name, _
                                                     c.Name, _
                                                     dataSourcePropertyName)

                        Else

                            DirectCast(c, UIList).DataSource = DirectCast(ds, IList)

                        End If
                    End If
                ElseIf TypeOf c Is UIPrintPreview Then

                    If String.IsNullOrEmpty(dataSourcePropertyName) Then

                        LogManager.LogFormat(LogLevel.WARN, LOGGER_NAME, "Screen {0}, UIPrintPreview {1} : No DataSourcePropertyName specified. Control will be empty.", _
                                                 Name, _
                                                 c.Name)

                    Else

                        Dim ds As Object = PropertyUtil.GetPropertyValue(Me, dataSourcePropertyName)
                        If ds Is Nothing Then
                            LogManager.LogFormat(LogLevel.WARN, LOGGER_NAME, "Screen {0}, UIPrintPreview {1} : Could not find DataSourcePropertyName {2}", _
                                                     Name, _
                                                     c.Name, _
                                                     dataSourcePropertyName)
                        ElseIf Not TypeOf ds Is Norlanor.Forms.Printing.PrintReportHeader Then
                            LogManager.LogFormat(LogLevel.WARN, LOGGER_NAME, "Screen {0}, UIPrintPreview {1} : DataSourcePropertyName {2} is not a PrintReportHeader", _
                                                     Name, _
                                                     c.Name, _
                                                     dataSourcePropertyName)
                        Else
                            DirectCast(c, UIPrintPreview).PrintReportHeader = DirectCast(ds, Norlanor.Forms.Printing.PrintReportHeader)
                        End If
                    End If
                End If
            End If

            ' Also publishes each control under its name as an extended attribute unless that name
            ' already has an entry; empty names are skipped.
            If Not SupportsExtendedAttribute(c.Name) Then SetExtendedAttribute(c.Name, c)

        Next c
    End Sub

#End Region

#Region "Truncated Content Bubble Helper"

    ''' <summary>
    ''' Shows the full text of a truncated element in a modal dialog; null or empty content shows
    ''' nothing. The text goes through a shared property set before the dialog is created, and the
    ''' screen refreshes when the dialog returns OK.
    ''' </summary>
    Protected Sub ShowContentBubble( _
                    ByVal sender As Object, _
                    ByVal e As ShowTruncatedContentEventArgs)

        Dim TruncatedText As String = ""
        If Not e.ElementContent Is Nothing Then TruncatedText = e.ElementContent
        If TruncatedText.Length <= 0 Then Return
        Try
            ShowTruncatedContentDialog.TruncatedText = TruncatedText
            Dim DLG As New ShowTruncatedContentDialog("Norlanor_ShowTruncatedContentDialog.fbp")
            If DLG.ShowDialog() = DialogResult.OK Then
                Me.Refresh()
            End If
            DLG.Dispose()
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

#End Region

#Region "IStep Methods"

    ''' <summary>
    ''' Stores the state, then raises JobDone with this screen as the finished step; clicked fields,
    ''' list rows and the alert timer all end here.
    ''' </summary>
    Protected Overridable Sub SetState(ByVal state As String)
        m_state = state
        RaiseEvent JobDone(Me)
    End Sub

#End Region

#Region "Overridable Methods"

    ''' <summary>
    ''' Initializes all of the UI Controls
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overridable Sub InitializeControls()

    End Sub

    ''' <summary>
    ''' Initializes the DataBindControl property to the appropriate DataSource
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overridable Sub InitializeData()

    End Sub

    ''' <summary>
    ''' Called after all of the starting initialization has been done and
    ''' the stop does not cause the form to be shown.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overridable Sub OnStarting()

    End Sub

    ''' <summary>
    ''' Also drops the controls published by InitializeDataBlueprintControls; the next Start
    ''' registers them again.
    ''' </summary>
    Protected Overridable Sub ClearData()
        If Not m_htDataObjects Is Nothing Then
            m_htDataObjects.Clear()
        End If
    End Sub

#End Region

#Region "Factory Methods"

    ''' <summary>
    ''' Builds a screen or returns a cached one. The cache key is the class name and the blueprint
    ''' file name without extension, upper-cased: "App.Login" with "login.fbp" gives
    ''' "APP.LOGIN_LOGIN". The blueprint path is BlueprintPath joined directly to the file name. The
    ''' type is loaded from the assembly name with its extension removed. The class needs a public
    ''' constructor taking one String and must derive from NorlanorScreen, or the call fails.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Shared Function CreateInstanceWithConfig(ByVal className As String, ByVal assemblyName As String, ByVal configFileName As String) As IJob
        If s_screenCache Is Nothing Then
            s_screenCache = New Dictionary(Of String, IJob)
        End If

        Dim strBlueprint As String = NorlanorCore.Instance.EnvironmentManager.BlueprintPath & configFileName

        Dim strCacheID As String = (className & "_" & System.IO.Path.GetFileNameWithoutExtension(strBlueprint)).ToUpper

        ' A cached screen is returned without being rebuilt.
        If s_screenCache.ContainsKey(strCacheID) Then Return s_screenCache.Item(strCacheID)

        Dim t As Type = Type.GetType(className & ", " & System.IO.Path.GetFileNameWithoutExtension(assemblyName))

        If t Is Nothing Then
            Throw New Exception("Unable to Create NorlanorScreen " & className & " " & assemblyName)
        End If

        Dim _types() As Type = New Type(0) {}
        _types(0) = GetType(String)

        Dim args() As Object = New Object(0) {}
        args(0) = strBlueprint

        Dim f As NorlanorScreen = CType(t.GetConstructor(_types).Invoke(args), NorlanorScreen)

        If Not f Is Nothing Then
            f.m_ScreenCacheID = strCacheID
            ' Every new screen is cached here; Start later removes screens whose blueprint did not
            ' set CacheScreen.
            s_screenCache.Add(strCacheID, f)
        End If

        Return f
    End Function

    ''' <summary>
    ''' Loads an include panel from the folder of the blueprint that includes it. Failed loads are
    ''' not cached, so a later call tries the file again.
    ''' </summary>
    Friend Shared Function GetIncludeControlConfig(ByVal ConfigFilePath As String, ByVal IncludeFileName As String) As cUIPanel
        If s_includeCache Is Nothing Then s_includeCache = New Dictionary(Of String, cUIPanel)

        If Not s_includeCache.ContainsKey(IncludeFileName.ToUpper) Then
            Dim ic As cUIPanel = XMLUtil.FromXMLFile(Of cUIPanel)(System.IO.Path.Combine(System.IO.Path.GetDirectoryName(ConfigFilePath), IncludeFileName))

            If ic Is Nothing Then Return Nothing

            s_includeCache.Add(IncludeFileName.ToUpper, ic)
            Return ic
        Else
            Return s_includeCache.Item(IncludeFileName.ToUpper)
        End If
    End Function

#End Region

#Region "IJob and IStep Methods"

    ''' <summary>
    ''' Order matters: controls are bound before InitializeData and OnStarting run, and the new
    ''' screen is shown before the previous one is hidden or disposed and before it becomes current.
    ''' A previous screen without CacheScreen is removed from the cache and disposed, so the next
    ''' factory call builds it anew.
    ''' </summary>
    Public Overridable Sub Start() Implements IJob.Start
        InitializeDataBlueprintControls()
        InitializeData()

        OnStarting()

        Me.Show()

        NorlanorCore.Instance.HideSplash()

        If Not (s_currentForm Is Nothing) And Not (s_currentForm Is Me) Then
            If s_currentForm.CacheScreen Then
                s_currentForm.Hide()
            Else
                If s_screenCache.ContainsKey(s_currentForm.m_ScreenCacheID) Then
                    s_screenCache.Remove(s_currentForm.m_ScreenCacheID)
                End If
                s_currentForm.Dispose()
            End If

        End If

        s_currentForm = Me

        If Not Me.IsDisposed Then
            Me.BringToFront()
        End If

    End Sub

    ''' <summary>
    ''' Empties the screen's attribute table once the step has finished.
    ''' </summary>
    Public Sub PostStepCleanUp() Implements IJob.PostStepCleanUp
        ClearData()
    End Sub

#End Region

#Region "IExtendedAttribute Methods"

    ''' <summary>
    ''' Returns Nothing both for an absent key and for a key stored with a Nothing value.
    ''' </summary>
    Public Function GetExtendedAttribute(ByVal key As String) As Object Implements IExtendedAttributeSupporter.GetExtendedAttribute
        If m_htDataObjects.Contains(key) Then
            Return m_htDataObjects(key)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Reports the runtime type of the stored value, or Nothing when the key is absent or its value
    ''' is Nothing.
    ''' </summary>
    Public Function GetExtendedAttributeType(ByVal key As String) As System.Type Implements IExtendedAttributeSupporter.GetExtendedAttributeType
        Dim t As Type = Nothing
        If m_htDataObjects.Contains(key) AndAlso Not m_htDataObjects(key) Is Nothing Then
            t = m_htDataObjects(key).GetType
        End If
        Return t
    End Function

    ''' <summary>
    ''' Replaces any existing value for the key, ignoring case; a null or empty key is ignored.
    ''' </summary>
    Public Sub SetExtendedAttribute(ByVal key As String, ByVal value As Object) Implements IExtendedAttributeSupporter.SetExtendedAttribute
        If Not String.IsNullOrEmpty(key) Then
            If m_htDataObjects.Contains(key) Then m_htDataObjects.Remove(key)
            m_htDataObjects.Add(key, value)
        End If
    End Sub

    Public Function SupportsExtendedAttribute(ByVal key As String) As Boolean Implements IExtendedAttributeSupporter.SupportsExtendedAttribute
        If Not String.IsNullOrEmpty(key) Then
            Return m_htDataObjects.Contains(key)
        Else
            Return False
        End If

    End Function


#End Region

#Region "ICultureUser Members"

    ''' <summary>
    ''' Looks up the title by its resource key; without a key the title is left unchanged.
    ''' </summary>
    Public Sub ApplyCulture() Implements ICultureUser.ApplyCulture

        If Not String.IsNullOrEmpty(TextRK) Then
            Me.Text = CultureManager.GetString(TextRK)
        End If

        Invalidate()
    End Sub

#End Region

#Region "IThemeUser Members"

    ''' <summary>
    ''' Takes the back and text colours from the current theme's screen body entries, then repaints.
    ''' </summary>
    Public Sub ApplyTheme() Implements IThemeUser.ApplyTheme
        Me.BackColor = ThemeManager.CurrentTheme.GetColor("screen.body.back")
        Me.ForeColor = ThemeManager.CurrentTheme.GetColor("screen.body.text")
        Invalidate()
    End Sub

#End Region

    ''' <summary>
    ''' Starting top edge of the SIP; ResetSipBounds overwrites it when the SIP is first created.
    ''' </summary>
    Public Shared s_SIPTop As Integer = 214

End Class

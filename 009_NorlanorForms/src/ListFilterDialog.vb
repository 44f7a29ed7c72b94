' Shows a list of filter sets and records which one the user picks. Shared state links separate
' runs of the dialog: Initialize stores the filter collection and current index,
' GenerateDefaultControls sizes and builds the list and an OK/Cancel bar from them, and the
' constructor binds the list to the same collection and preselects the index. OK clicks and row
' clicks both go through OnSelected, which copies the chosen index back into the shared field for
' the caller and the next dialog.
#Region ".Net Framework Imports - Windows"
Imports System
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Windows.Forms.Layout
#End Region

Imports Norlanor

Public Class ListFilterDialog
    Inherits NorlanorDialogBase

#Region "*** Member Variable Declarations ***"
    Private m_bodyList As UIList
    Private m_actionBar As UIPanel

    ''' <summary>
    ''' Shared, so Initialize must run before a dialog is created; GenerateDefaultControls reads its
    ''' Count and the constructor binds it as the data source.
    ''' </summary>
    Private Shared m_filterSets As FilterSetCollection
    Private Shared m_selectedIndex As Integer
#End Region

#Region "Public Properties"
    Public Shared Property SelectedIndex() As Integer
        Get
            Return m_selectedIndex
        End Get
        Set(ByVal value As Integer)
            m_selectedIndex = value
        End Set
    End Property
#End Region

#Region "Constructors"
    Public Sub New(ByVal ConfigFileName As String)
        MyBase.New(ConfigFileName)

        AddControlEventHandlers(Me)

        m_bodyList.DataSource = m_filterSets
        m_bodyList.SelectedDataSourceIndex = m_selectedIndex
    End Sub
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Recursively wires the FieldClicked event of every nested UIPanel, plus the UIList's
    ''' FieldClicked and RowClicked, to this dialog's handlers; if more than one UIList exists,
    ''' m_bodyList ends up as the last one visited.
    ''' </summary>
    Private Sub AddControlEventHandlers(ByVal parentCtl As Control)
        Dim ctl As Control
        For Each ctl In parentCtl.Controls
            If TypeOf ctl Is UIPanel Then
                Dim panel As UIPanel = CType(ctl, UIPanel)
                AddHandler panel.FieldClicked, AddressOf Control_FieldClicked
            Else
                If TypeOf ctl Is UIList Then
                    m_bodyList = CType(ctl, UIList)
                    AddHandler m_bodyList.FieldClicked, AddressOf Control_FieldClicked
                    AddHandler m_bodyList.RowClicked, AddressOf List_RowClicked
                End If
            End If

            If ctl.Controls.Count > 0 Then
                AddControlEventHandlers(ctl)
            End If
        Next
    End Sub

    Public Shared Sub Initialize(ByVal filterSets As FilterSetCollection, ByVal currentFilterIndex As Integer)
        m_filterSets = filterSets
        m_selectedIndex = currentFilterIndex
    End Sub
#End Region

    Protected Overrides Sub GenerateDefaultControls()
        MyBase.GenerateDefaultControls()

        Dim showHeader As Boolean = False
        Dim itemHeight As Integer = 35
        Dim screenHeight As Integer = CType(NorlanorCore.Instance.EnvironmentManager.ScreenHeight / NorlanorCore.Instance.EnvironmentManager.ScreenScaleFactor, Integer)
        Dim screenWidth As Integer = CType(NorlanorCore.Instance.EnvironmentManager.ScreenWidth / NorlanorCore.Instance.EnvironmentManager.ScreenScaleFactor, Integer)
        Dim actionBarHeight As Integer = If(screenHeight <= 320, 50, 70)
        Dim headerHeight As Integer = If(showHeader, 25, 0)
        ' 80 pixels of margin are reserved besides the header and action bar; e.g. a 240x320
        ' unscaled screen gives actionBarHeight 50, header 0 and desiredListHeight 320 - (0 + 50 +
        ' 80) = 190.
        Dim desiredListHeight As Integer = screenHeight - (headerHeight + actionBarHeight + 80)
        Dim actualListHeight As Integer = m_filterSets.Count * itemHeight
        ' Caps the list to whole rows that fit: 8 filter sets need 280, which exceeds 190, so it
        ' becomes Floor(190 / 35) * 35 = 175, i.e. 5 visible rows; with no filter sets the list
        ' height is 0.
        If actualListHeight > desiredListHeight Then actualListHeight = CType(Math.Floor(CDbl(desiredListHeight) / itemHeight), Integer) * itemHeight

        If screenWidth > 240 Then
            DialogWidth = 240
        Else
            DialogWidth = 200
        End If
        ' Continuing the example, width 240 is not above 240 so DialogWidth is 200, and
        ' DialogHeight is 0 + 175 + 50 = 225.
        DialogHeight = headerHeight + actualListHeight + actionBarHeight

        m_bodyList = New UIList
        m_bodyList.TabIndex = 0
        m_bodyList.HeaderTemplate.Width = Me.DialogWidth
        m_bodyList.HeaderTemplate.Height = headerHeight
        m_bodyList.DataTemplate.Width = Me.DialogWidth
        m_bodyList.DataTemplate.Height = itemHeight
        m_bodyList.Parent = Me
        If showHeader Then
            m_bodyList.ListStyle = ListStyle.ShowHeader

            Dim headerHeading As New LabelElement()
            headerHeading.Bounds = New Rectangle(0, 0, m_bodyList.HeaderTemplate.Width, m_bodyList.HeaderTemplate.Height)
            headerHeading.Padding = New Padding(0, 0, 0, 0)
            headerHeading.ContentAlignment = Alignment.MidCenter
            headerHeading.BorderStyle = Border.All
            headerHeading.TextRK = "Filter List Data"
            headerHeading.FontSK = "mediumbolditalic"
            m_bodyList.HeaderTemplate.Fields.Add(headerHeading)
        Else
            m_bodyList.ListStyle = ListStyle.None
        End If

        Dim listItem As New DataElement()
        listItem.Bounds = New Rectangle(0, 0, m_bodyList.DataTemplate.Width, m_bodyList.DataTemplate.Height)
        listItem.Padding = New Padding(3, 0, 0, 0)
        listItem.ContentAlignment = Alignment.MidLeft
        listItem.BorderStyle = Border.All
        listItem.PropertyName = "Text"
        listItem.FontSK = "mediumbold"
        m_bodyList.DataTemplate.Fields.Add(listItem)

        m_bodyList.Bounds = New Rectangle(0, 0, Me.DialogWidth, headerHeight + actualListHeight)

        m_actionBar = New UIPanel
        m_actionBar.TabIndex = 1
        m_actionBar.Bounds = New Rectangle(0, Me.DialogHeight - actionBarHeight, Me.DialogWidth, actionBarHeight)
        m_actionBar.BackColorSK = "popup.back"

        ' With DialogWidth 200 each button is 90 wide; OK sits at x 0 and Cancel at 200 - 90 =
        ' 110, leaving a 20-pixel gap between them.
        Dim buttonWidth As Integer = (Me.DialogWidth \ 2) - 10

        Dim cmdOk As New ButtonElement
        cmdOk.TabIndex = 0
        cmdOk.Name = "OK"
        cmdOk.Bounds = New Rectangle(0, 3, buttonWidth, actionBarHeight - 4)
        cmdOk.TextRK = "system.ok"
        m_actionBar.DataTemplate.Fields.Add(cmdOk)

        Dim cmdCancel As New ButtonElement
        cmdCancel.TabIndex = 1
        cmdCancel.Name = "CANCEL"
        cmdCancel.Bounds = New Rectangle(Me.DialogWidth - buttonWidth, 3, buttonWidth, actionBarHeight - 4)
        cmdCancel.TextRK = "system.cancel"
        m_actionBar.DataTemplate.Fields.Add(cmdCancel)

        m_actionBar.Parent = Me
    End Sub

#Region "*** Event Handlers ***"
    Private Sub Control_FieldClicked(ByVal sender As Object, ByVal e As FieldClickedEventArgs)
        ' Matches the Name values given to the two buttons in GenerateDefaultControls; clicks on
        ' any other field are ignored.
        Select Case e.Field.Name
            Case "OK"
                OnSelected()
            Case "CANCEL"
                OnCancelled()
        End Select
    End Sub

    Private Sub List_RowClicked(ByVal sender As Object, ByVal e As RowClickedEventArgs)
        OnSelected()
    End Sub

    ''' <summary>
    ''' Without a selected data object the result is Cancel and the shared index is left unchanged;
    ''' otherwise the index is stored before DialogResult is set, so SelectedIndex is current when
    ''' the caller reads the result.
    ''' </summary>
    Private Sub OnSelected()
        If m_bodyList.SelectedDataObject IsNot Nothing Then
            m_selectedIndex = m_bodyList.SelectedDataSourceIndex
            Me.DialogResult = Windows.Forms.DialogResult.OK
        Else
            Me.DialogResult = Windows.Forms.DialogResult.Cancel
        End If
    End Sub

    Private Sub OnCancelled()
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub

#End Region
End Class

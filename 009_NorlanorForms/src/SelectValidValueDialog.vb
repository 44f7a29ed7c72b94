' A modal picker that lists the valid values for one data element and writes the chosen code back
' into the bound data object. Initialize must run first. It fills shared state (element,
' container, display list, preselected index) that GenerateDefaultControls uses to size the layout
' and that the constructor binds to the list. A row click or OK writes the code and sets
' DialogResult to OK. Cancel, or OK with nothing selected, gives Cancel.
Option Strict On
Option Explicit On

Public Class SelectValidValueDialog
    Inherits NorlanorDialogBase

    Private m_bodyList As UIList
    Private m_actionBar As UIPanel
    ''' <summary>
    ''' These are shared so that Initialize, which runs before any instance exists, can prepare what
    ''' the next dialog shows.
    ''' </summary>
    Private Shared m_valueList As List(Of ValidValueDisplay)
    Private Shared m_dataElement As DataElement
    Private Shared m_fieldContainer As FieldContainer
    Private Shared m_selectedIndex As Integer

    Public Sub New(ByVal ConfigFileName As String)

        MyBase.New(ConfigFileName)

        ' Walks the control tree to hook events, and sets m_bodyList to the list found there
        ' before its DataSource is assigned.
        AddControlEventHandlers(Me)

        m_bodyList.DataSource = m_valueList

        ' Preselects the entry that matches the element's current value, as found by Initialize.
        m_bodyList.SelectedDataSourceIndex = m_selectedIndex

    End Sub

    Private Sub AddControlEventHandlers(ByVal parentCtl As Control)
        Try
            ' Recursion reaches nested panels and lists. If there are several lists, m_bodyList
            ' ends up as the last one visited.
            For Each ctl As Control In parentCtl.Controls

                If TypeOf ctl Is UIPanel Then
                    AddHandler CType(ctl, UIPanel).FieldClicked, AddressOf Control_FieldClicked
                ElseIf TypeOf ctl Is UIList Then
                    m_bodyList = CType(ctl, UIList)
                    AddHandler m_bodyList.FieldClicked, AddressOf Control_FieldClicked
                    AddHandler m_bodyList.RowClicked, AddressOf List_RowClicked
                End If

                If ctl.Controls.Count > 0 Then AddControlEventHandlers(ctl)
            Next
        Finally

        End Try
    End Sub

    Public Shared Sub Initialize(ByVal de As DataElement, ByVal fc As FieldContainer)

        m_dataElement = de
        m_fieldContainer = fc

        ' The list is reused and the index reset, so a selection from an earlier dialog does not
        ' carry over.
        If m_valueList Is Nothing Then m_valueList = New List(Of ValidValueDisplay)
        m_valueList.Clear()
        m_selectedIndex = 0

        Dim currentValue As String = String.Empty
        Dim curValue As Object = de.GetRawPropertyValue(fc.DataObject)
        If curValue IsNot Nothing Then currentValue = curValue.ToString

        Dim itemIndex As Integer = 0

        ' A configured null-value label becomes the first entry, with a Nothing code, and pushes
        ' every real value down one index.
        If Not String.IsNullOrEmpty(de.ValidValueNullRK) Then
            Dim displayText As String = CultureManager.GetString(de.ValidValueNullRK)
            m_valueList.Add(New ValidValueDisplay(Nothing, displayText))
            itemIndex = 0
            itemIndex += 1
        End If

        Dim vvList As List(Of ValidValue) = ValidValueManager.GetValidValues(de.ValidValueKey)
        If vvList Is Nothing Then Exit Sub

        For Each validValue As ValidValue In vvList
            m_valueList.Add(New ValidValueDisplay(validValue.ValueCode, validValue.GetFormattedDisplayText(de.FormatString)))
            ' Matching is case-insensitive. Example: with a null entry, values A and B, and a
            ' current value of "b", B sits at index 2, so m_selectedIndex becomes 2. With no
            ' match, index 0 stays selected.
            If validValue.ValueCode.Equals(currentValue, StringComparison.InvariantCultureIgnoreCase) Then
                m_selectedIndex = itemIndex
            End If

            itemIndex += 1
        Next

    End Sub

    Protected Overrides Sub GenerateDefaultControls()

        MyBase.GenerateDefaultControls()

        Dim ITEM_HEIGHT As Integer = 35
        Dim SCREEN_HEIGHT As Integer
        Dim SCREEN_WIDTH As Integer
        Dim ACTIONBAR_HEIGHT As Integer
        Dim HEADER_HEIGHT As Integer
        Dim MAX_LIST_HEIGHT As Integer
        Dim listHeight As Integer
        Dim bWidth As Integer
        Dim lbl As LabelElement
        Dim de As DataElement

        ' Sizes are in unscaled units: each physical screen dimension is divided by the scale
        ' factor.
        SCREEN_HEIGHT = CInt(NorlanorCore.Instance.EnvironmentManager.ScreenHeight / NorlanorCore.Instance.EnvironmentManager.ScreenScaleFactor)
        SCREEN_WIDTH = CInt(NorlanorCore.Instance.EnvironmentManager.ScreenWidth / NorlanorCore.Instance.EnvironmentManager.ScreenScaleFactor)
        ACTIONBAR_HEIGHT = If(SCREEN_HEIGHT <= 320, 50, 70)
        HEADER_HEIGHT = If(String.IsNullOrEmpty(m_dataElement.FieldDisplayNameRK), 0, 25)
        MAX_LIST_HEIGHT = SCREEN_HEIGHT - 80 - ACTIONBAR_HEIGHT - HEADER_HEIGHT

        listHeight = m_valueList.Count * ITEM_HEIGHT

        ' Too many values are cut down to the whole rows that fit. Example: at a height of 320
        ' with a header, the cap is 320 - 80 - 50 - 25 = 165, so ten values (350) become Floor(165
        ' / 35) * 35 = 140, which is four rows.
        If listHeight > MAX_LIST_HEIGHT Then
            listHeight = CInt(Math.Floor(MAX_LIST_HEIGHT / ITEM_HEIGHT)) * ITEM_HEIGHT
        End If

        If SCREEN_WIDTH <= 240 Then
            DialogWidth = 200
        Else
            DialogWidth = 240
        End If

        ' Header, visible rows and action bar fill the dialog exactly, so the example above gives
        ' 25 + 140 + 50 = 215.
        DialogHeight = HEADER_HEIGHT + listHeight + ACTIONBAR_HEIGHT

        m_bodyList = New UIList
        m_bodyList.TabIndex = 0

        ' add columns to list
        ' add headers if necessary

        m_bodyList.HeaderTemplate.Width = DialogWidth
        m_bodyList.HeaderTemplate.Height = HEADER_HEIGHT
        m_bodyList.DataTemplate.Width = DialogWidth
        m_bodyList.DataTemplate.Height = ITEM_HEIGHT

        m_bodyList.Parent = Me

        ' The header row appears only when the element has a display-name key. Otherwise
        ' HEADER_HEIGHT is 0 and the data rows start at the top.
        If Not String.IsNullOrEmpty(m_dataElement.FieldDisplayNameRK) Then

            m_bodyList.ListStyle = ListStyle.ShowHeader

            ' Create Column Label
            lbl = New LabelElement
            With lbl
                .Bounds = New Rectangle(0, 0, m_bodyList.HeaderTemplate.Width, m_bodyList.HeaderTemplate.Height)
                .Padding = New Padding(0, 0, 0, 0)
                .ContentAlignment = Alignment.MidCenter
                .BorderStyle = Border.All
                .TextRK = m_dataElement.FieldDisplayNameRK
                .FontSK = "mediumbolditalic"
            End With

            m_bodyList.HeaderTemplate.Fields.Add(lbl)
        Else
            m_bodyList.ListStyle = ListStyle.None
        End If

        de = New DataElement
        With de
            .Bounds = New Rectangle(0, 0, m_bodyList.DataTemplate.Width, m_bodyList.DataTemplate.Height)
            .Padding = New Padding(3, 0, 0, 0)
            .ContentAlignment = Alignment.MidLeft
            .BorderStyle = Border.All
            ' Each row binds to ValidValueDisplay.DisplayText, the formatted text built in
            ' Initialize.
            .PropertyName = "DisplayText"
            .FontSK = "mediumbold"
        End With

        m_bodyList.DataTemplate.Fields.Add(de)

        m_bodyList.Bounds = New Rectangle(0, 0, DialogWidth, HEADER_HEIGHT + listHeight)

        m_actionBar = New UIPanel
        m_actionBar.TabIndex = 1
        m_actionBar.Bounds = New Rectangle(0, DialogHeight - ACTIONBAR_HEIGHT, DialogWidth, ACTIONBAR_HEIGHT)
        m_actionBar.BackColorSK = "popup.back"

        ' This leaves a 20-unit gap between the two buttons. At a width of 240, each button is 110
        ' wide, with OK at x 0 and Cancel at x 130.
        bWidth = DialogWidth \ 2 - 10

        Dim okButtonElement As New ButtonElement
        With okButtonElement
            .TabIndex = 0
            ' Control_FieldClicked matches on these Name strings, so the two must stay in step.
            .Name = "OK"
            .Bounds = New Rectangle(0, 3, bWidth, ACTIONBAR_HEIGHT - 4)
            .TextRK = "system.ok"
        End With
        m_actionBar.DataTemplate.Fields.Add(okButtonElement)

        Dim cancelButtonElement As New ButtonElement
        With cancelButtonElement
            .TabIndex = 1
            .Name = "CANCEL"
            .Bounds = New Rectangle(DialogWidth - bWidth, 3, bWidth, ACTIONBAR_HEIGHT - 4)
            .TextRK = "system.cancel"
        End With
        m_actionBar.DataTemplate.Fields.Add(cancelButtonElement)

        m_actionBar.Parent = Me


    End Sub
    Private Sub Control_FieldClicked(ByVal sender As Object, ByVal e As FieldClickedEventArgs)
        Select Case e.Field.Name

            Case "OK"
                OnSelected()

            Case "CANCEL"
                OnCancelled()

        End Select

    End Sub
    Private Sub List_RowClicked(ByVal sender As Object, ByVal e As RowClickedEventArgs)
        ' A row click accepts that row straight away, without pressing OK.
        OnSelected()
    End Sub

    Private Sub OnSelected()
        If m_bodyList.SelectedDataObject IsNot Nothing Then
            Dim selectedCode As String = CType(m_bodyList.SelectedDataObject, ValidValueDisplay).Code
            ' For the null entry the code is Nothing, and it is written to the property unchanged.
            m_dataElement.SetPropertyValue(m_fieldContainer.DataObject, selectedCode)
            DialogResult = Windows.Forms.DialogResult.OK
        Else
            ' With nothing selected the result is Cancel, and the data object is left untouched.
            DialogResult = Windows.Forms.DialogResult.Cancel
        End If

    End Sub

    Private Sub OnCancelled()
        DialogResult = Windows.Forms.DialogResult.Cancel

    End Sub

    ''' <summary>
    ''' Pairs a valid value's code with its display text for binding in the list.
    ''' </summary>
    Private Class ValidValueDisplay
        Private m_validValueCode As String
        Private m_displayText As String

        Public Property Code() As String
            Get
                Return m_validValueCode
            End Get
            Set(ByVal value As String)
                m_validValueCode = value
            End Set
        End Property

        Public Property DisplayText() As String
            Get
                Return m_displayText
            End Get
            Set(ByVal value As String)
                m_displayText = value
            End Set
        End Property

        Public Sub New(ByVal cd As String, ByVal displayText As String)
            Me.m_validValueCode = cd
            Me.m_displayText = displayText
        End Sub
    End Class
End Class

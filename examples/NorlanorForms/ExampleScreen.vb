Imports Norlanor.Configuration
Imports Norlanor.Forms.Printing

''' <summary>
''' A screen with sample data for the blueprints to bind to.
''' </summary>
Public Class ExampleScreen
    Inherits NorlanorScreen

    ''' <summary>
    ''' VB runs property initializers right after MyBase.New, so Notes and Report already hold their
    ''' initial values here. The report text is built only once, so a later change to Notes does not
    ''' reach it.
    ''' </summary>
    Public Sub New(ByVal configFilePath As String)
        MyBase.New(configFilePath)
        ' Each F element sets the font for the DT elements after it. The bold 10-point title is
        ' drawn first. The DL then runs across the 400-wide page at y 45 under the title box. The
        ' second F gives 8 point for the wrapped notes box.
        Report.PrintCommands =
            "<Report name='Example' width='400' height='300' printerDPI='203'>" &
            "<F n='Tahoma' s='10' b='true' i='false' u='false'/>" &
            "<DT x='10' y='10' w='380' h='30' ww='false' a='0' t='Site report'/>" &
            "<DL x1='10' y1='45' x2='390' y2='45'/>" &
            "<F n='Tahoma' s='8' b='false' i='false' u='false'/>" &
            "<DT x='10' y='55' w='380' h='200' ww='true' a='0' t='" & Notes & "'/></Report>"
    End Sub

    ''' <summary>
    ''' The edited values are kept, with their types, in the Norlanor user settings
    ''' (NorlanorSettings.xml), so a screen made again or a restart shows them.
    ''' </summary>
    Private Shared ReadOnly Property Settings As UserSettingsManager
        Get
            ' The manager is fetched from the core on every access and is never cached in the
            ' screen.
            Return NorlanorCore.Instance.UserSettingsManager
        End Get
    End Property

    ''' <summary>
    ''' On the first write of a key, this creates the setting with the given type in the Example
    ''' category. Later writes change only Value, and the type passed on those calls is ignored.
    ''' </summary>
    Private Shared Sub Keep(ByVal key As String, ByVal type As SettingTypeEnum, ByVal value As Object)
        Dim setting As Setting = Settings.GetUserSetting(key)
        If setting Is Nothing Then
            setting = New Setting() With {.Key = key, .SettingType = type, .Category = "Example"}
            Settings.AddUserSetting(setting)
        End If
        setting.Value = value
    End Sub

    Public Property CustomerName As String
        Get
            ' Each getter returns its default until the key is first written. For example, a fresh
            ' settings store reads Quantity as 12 and Price as 2.5.
            Return Settings.GetString("CustomerName", "Ada Lovelace")
        End Get
        Set(ByVal value As String)
            Keep("CustomerName", SettingTypeEnum.SETTINGTYPE_STRING, value)
        End Set
    End Property

    Public Property Quantity As Integer
        Get
            Return Settings.GetInt32("Quantity", 12)
        End Get
        Set(ByVal value As Integer)
            Keep("Quantity", SettingTypeEnum.SETTINGTYPE_INTEGER, value)
        End Set
    End Property

    Public Property Price As Double
        Get
            Return Settings.GetDouble("Price", 2.5)
        End Get
        Set(ByVal value As Double)
            Keep("Price", SettingTypeEnum.SETTINGTYPE_DOUBLE, value)
        End Set
    End Property

    Public Property Visited As DateTime
        Get
            ' A fixed default moment is returned until a Visited value has been kept.
            Return Settings.GetDateTime("Visited", New DateTime(2026, 12, 1, 9, 30, 0))
        End Get
        Set(ByVal value As DateTime)
            Keep("Visited", SettingTypeEnum.SETTINGTYPE_DATETIME, value)
        End Set
    End Property

    Public Property Approved As Boolean
        Get
            Return Settings.GetBoolean("Approved", True)
        End Get
        Set(ByVal value As Boolean)
            Keep("Approved", SettingTypeEnum.SETTINGTYPE_BOOLEAN, value)
        End Set
    End Property

    Public Property Level As Integer
        Get
            Return Settings.GetInt32("Level", 40)
        End Get
        Set(ByVal value As Integer)
            Keep("Level", SettingTypeEnum.SETTINGTYPE_INTEGER, value)
        End Set
    End Property

    Public Property Colour As String
        Get
            Return Settings.GetString("Colour", "G")
        End Get
        Set(ByVal value As String)
            Keep("Colour", SettingTypeEnum.SETTINGTYPE_STRING, value)
        End Set
    End Property

    ''' <summary>The passive alerts waiting in the AlertManager.</summary>
    Public ReadOnly Property PassiveAlerts As Integer
        Get
            ' The count is taken afresh on every read, so it follows alerts added to or removed
            ' from the passive list between reads.
            Return NorlanorCore.Instance.AlertManager.PassivePendingAlerts.Count
        End Get
    End Property
    ''' <summary>
    ''' Signature and Notes are plain auto-properties that are not kept in the settings. Their edits
    ''' last only as long as this screen instance.
    ''' </summary>
    Public Property Signature As String = ""
    Public Property Notes As String = "A long note that does not fit into its field on a small screen, so its full text is shown on request."
    Public Property Report As New PrintReportHeader()
    ''' <summary>
    ''' These are five fixed rows, built anew for each screen instance, so changes to them are not
    ''' kept.
    ''' </summary>
    Public Property Items As New List(Of ExampleItem) From {
        New ExampleItem("North cell", "Landfill A", 12.5, True),
        New ExampleItem("South cell", "Landfill A", 3.25, False),
        New ExampleItem("Gas well 7", "Landfill B", 40.0, False),
        New ExampleItem("Leachate sump", "Landfill B", 0.5, True),
        New ExampleItem("Perimeter", "Landfill C", 7.75, False)}
End Class

''' <summary>
''' One row of the example list.
''' </summary>
Public Class ExampleItem
    Public Sub New(ByVal name As String, ByVal category As String, ByVal amount As Double, ByVal done As Boolean)
        Me.Name = name
        Me.Category = category
        Me.Amount = amount
        Me.Done = done
    End Sub

    Public Property Name As String
    Public Property Category As String
    Public Property Amount As Double
    Public Property Done As Boolean
End Class

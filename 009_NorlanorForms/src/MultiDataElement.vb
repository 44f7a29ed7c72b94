Imports System.Text

''' <summary>
''' Text made from several bound properties, formatted like a button's text: FormatStringRK
''' gives a composite format for the values in ElementDataList order ("{0} {1} ..." without one).
''' </summary>
Public Class MultiDataElement
    Inherits TextElementBase

    Private m_elementDataList As New List(Of ElementDataSource)
    ''' <summary>
    ''' This is empty rather than Nothing, so GetTextFromData can test Length directly. ApplyConfig
    ''' leaves it empty when the config has no key.
    ''' </summary>
    Private m_formatStringRK As String = String.Empty

    Public ReadOnly Property ElementDataList() As List(Of ElementDataSource)
        Get
            Return m_elementDataList
        End Get
    End Property

    Friend Overrides Function GetTextFromData(ByVal dataSource As Object) As String
        Dim format As String
        ' A set key is resolved through CultureManager to the format string. Otherwise one
        ' placeholder is built per data source: three sources give "{0} {1} {2}", and an empty
        ' list gives an empty format.
        If m_formatStringRK.Length > 0 Then
            format = CultureManager.GetString(m_formatStringRK)
        Else
            Dim sb As New StringBuilder
            For i As Integer = 0 To m_elementDataList.Count - 1
                If i > 0 Then sb.Append(" ")
                sb.Append("{").Append(i).Append("}")
            Next
            format = sb.ToString()
        End If
        Return ButtonElement.GenerateFormattedText(m_elementDataList, dataSource, format)
    End Function

    ''' <summary>
    ''' The config's data sources are added after any already in the list, which is not cleared
    ''' first.
    ''' </summary>
    Friend Overloads Sub ApplyConfig(ByVal config As Config.cMultiDataElement)
        MyBase.ApplyConfig(config)
        ' A missing or empty key in the config keeps the current key, which starts out empty.
        If Not String.IsNullOrEmpty(config.FormatStringRK) Then m_formatStringRK = config.FormatStringRK
        For Each source As Config.cElementDataSource In config.ElementDataSources.ElementDataSourceList
            Dim elementData As New ElementDataSource
            elementData.ApplyConfig(source)
            m_elementDataList.Add(elementData)
        Next
    End Sub
End Class

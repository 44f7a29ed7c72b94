Imports System
Imports System.Collections.Generic
Imports System.IO
Imports System.Xml.Serialization
Imports Norlanor.Util

''' <summary>
''' Shared cache of valid-value lists from every file in the validvalues folder, keyed by
''' lower-cased category key and loaded on first use.
''' </summary>
Public Class ValidValueManager

#Region " Property Declarations "

    Private Shared s_categoryDictionary As Dictionary(Of String, List(Of ValidValue))
    Private Shared s_isLoaded As Boolean

#End Region

#Region " Public Methods "

    ''' <summary>
    '''	Retrieves a list of valid values for a given category key
    ''' </summary>
    ''' <param name="categoryKey">Category Key</param>
    Public Shared Function GetValidValues(ByVal categoryKey As String) As List(Of ValidValue)
        ' The first lookup loads all files. Later lookups reuse the cache until
        ' LoadValidValues is called again.
        If s_isLoaded = False Then
            LoadValidValues()
        End If

        ' A category key of Nothing throws on ToLower. An unknown key returns Nothing rather
        ' than an empty list.
        If s_categoryDictionary Is Nothing OrElse _
            s_categoryDictionary.ContainsKey(categoryKey.ToLower) = False Then
            Return Nothing
        Else
            Return s_categoryDictionary(categoryKey.ToLower)
        End If
    End Function

    ''' <summary>
    '''	Retrieves a specific valid value given the category key
    '''	and the valueCode
    ''' </summary>
    ''' <param name="categoryKey">Category Key</param>
    ''' <param name="valueCode">Value Code</param>
    Public Shared Function GetValidValue(ByVal categoryKey As String, ByVal valueCode As String) As ValidValue
        Dim _ValidValue As ValidValue = Nothing

        Dim _values As List(Of ValidValue) = GetValidValues(categoryKey)

        If Not _values Is Nothing Then
            For i As Integer = 0 To _values.Count - 1
                ' The comparison ignores case and uses the invariant culture. If codes repeat,
                ' the first match in file order wins.
                If _values(i).ValueCode.Equals(valueCode, System.StringComparison.InvariantCultureIgnoreCase) Then
                    _ValidValue = _values(i)
                    Exit For
                End If
            Next
        End If

        Return _ValidValue
    End Function

    ''' <summary>
    '''	Retrieves the default valid value given a category key
    ''' </summary>
    ''' <param name="categoryKey">Category Key</param>
    Public Shared Function GetDefaultValidValue(ByVal categoryKey As String) As ValidValue
        Dim _ValidValue As ValidValue = Nothing

        Dim _values As List(Of ValidValue) = GetValidValues(categoryKey)

        If Not _values Is Nothing Then
            For i As Integer = 0 To _values.Count - 1
                ' If several values are marked default, the first one is returned. If none is
                ' marked, the result is Nothing.
                If _values(i).IsDefault = True Then
                    _ValidValue = _values(i)
                    Exit For
                End If
            Next
        End If

        Return _ValidValue
    End Function

    ''' <summary>
    '''	Causes the valid values to be loaded into memory
    ''' </summary>
    Public Shared Sub LoadValidValues()
        ' The flag stays False until every file has loaded, so a load that throws is retried
        ' on the next lookup.
        s_isLoaded = False
        If s_categoryDictionary Is Nothing Then
            s_categoryDictionary = New Dictionary(Of String, List(Of ValidValue))
        Else
            s_categoryDictionary.Clear()
        End If

        ' Load files from \validvalues directory
        Dim _directory As New DirectoryInfo(String.Concat(NorlanorCore.Instance.EnvironmentManager.AppPath, "validvalues"))

        ' Loop over each valid value file
        Dim _files As FileInfo() = _directory.GetFiles("*.*")

        For i As Integer = 0 To _files.Length - 1
            Dim _validValues As ValidValues = XMLUtil.FromXMLFile(Of ValidValues)(_files(i).FullName)

            If Not _validValues Is Nothing Then
                For j As Integer = 0 To _validValues.CategoryList.Count - 1
                    ' Dictionary.Add throws if two files, or two categories, share a key that
                    ' is equal after lower-casing.
                    s_categoryDictionary.Add( _
                        _validValues.CategoryList(j).Key.ToLower, _
                        _validValues.CategoryList(j).ValidValueList)
                Next
            End If
        Next

        s_isLoaded = True
    End Sub

#End Region

End Class

Imports System.Globalization
Imports System.Resources
Imports System.Collections.Generic

Public Class Language
    Private _Language As String
    ''' <summary>
    ''' Held per instance, so each instance caches only its own language,
    ''' and each write saves all of it under this instance's language.
    ''' </summary>
    Private _Dict As New Dictionary(Of String, String)
    Private _createFiles As Boolean = False
    Private _bEnglish As Boolean = False

    Public Property CreateFiles() As Boolean
        Get
            Return _createFiles
        End Get
        Set(ByVal value As Boolean)
            _createFiles = value
        End Set
    End Property

    Default Public ReadOnly Property TranslatedString(ByVal What As String) As String
        Get
            'Do not translate twice, in case an english language was selected
            If _bEnglish Then
                Return What
            End If

            Dim [String] As String

            'If string was already translated, return it from the cache
            If _Dict.ContainsKey(What) Then
                [String] = _Dict(What)
            Else
                [String] = What

                'Do not add numbers to dictionary, it might kill the translation string if the number is changed
                If Not IsNumeric(What) Then
                    ' New texts map to themselves and are saved as "Text|||Text" until someone
                    ' edits the value.
                    _Dict.Add(What, [String])
                    WriteToFile()
                End If
            End If
            Return [String]
        End Get
    End Property

    Public Sub Translate(ByVal Controls As Control.ControlCollection)
        'Do not translate twice, in case an english language was selected
        If _bEnglish Then
            Return
        End If

        For Each ctrl As Control In Controls
            Translate(ctrl)
        Next
        WriteToFile()
    End Sub

    Public Sub Translate(ByVal Ctrl As Control)
        'Do not translate twice, in case an english language was selected
        If _bEnglish Then
            Return
        End If
        Try
            If Ctrl.Text.Length > 0 Then
                Ctrl.Text = Me.TranslatedString(Ctrl.Text)
            Else
                'if the control has no text try to handle it through the TextDefault property
                Try
                    Dim TextDefault As String
                    TextDefault = CStr(Ctrl.GetType.GetProperty("TextDefault").GetValue(Ctrl, Nothing))
                    Ctrl.GetType.GetProperty("TextDefault").SetValue(Ctrl, TranslatedString(TextDefault), Nothing)
                Catch ex As Exception
                    'the class has no TextDefault property, ok, lets continue
                End Try
            End If
        Catch ex As Exception
            'some controls can crash on assigning text ( the property has no set method. i.e. TscOpenFileDialog has no property Title with a setmethod.
            'so if an exception happens, skip translating this control
        End Try
        ' Child controls are still visited when the control's own text could not be set.
        If Ctrl.Controls.Count > 0 Then
            Translate(Ctrl.Controls)
        End If
        WriteToFile()
    End Sub

    Public Sub Translate(ByVal Form As Form)
        'Do not translate twice, in case an english language was selected
        If _bEnglish Then
            Return
        End If

        Form.Text = Me.TranslatedString(Form.Text)
        Translate(Form.Controls)
    End Sub

    Public Sub New(ByVal Language As String)
        If Language.Length = 0 Then
            Language = CultureInfo.CurrentCulture.Name
        End If
        _Language = Language

        'Do not translate twice, in case an english language was selected
        If _Language.StartsWith("en-", StringComparison.Ordinal) Then
            _bEnglish = True
        Else
            LoadFromFile()
        End If
    End Sub

    Public Sub New()
        MyClass.New(CultureInfo.CurrentCulture.Name)
    End Sub

    Private Sub WriteToFile()
        Dim sFolder As String = System.Reflection.Assembly.GetExecutingAssembly.GetName.CodeBase
        sFolder = New Uri(sFolder).LocalPath
        Dim fsKey As System.IO.StreamWriter

        Dim sName As String = sFolder + "." + _Language
        sName = IO.Path.GetDirectoryName(sName) + "\Locale\" + IO.Path.GetFileName(sName)

        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(sName))
        ' False overwrites the file, so the whole cache is rewritten on every call.
        fsKey = New System.IO.StreamWriter(sName, False)
        Dim Key As String

        For Each Key In _Dict.Keys
            fsKey.WriteLine(Key + "|||" + _Dict(Key))
        Next
        fsKey.Close()
    End Sub

    Private Sub LoadFromFile()
        Dim sFolder As String = System.Reflection.Assembly.GetExecutingAssembly.GetName.CodeBase
        sFolder = New Uri(sFolder).LocalPath
        Dim sKey As String
        Dim sValue As String
        Dim iIndex As Integer

        Dim sName As String = sFolder + "." + _Language
        sName = IO.Path.GetDirectoryName(sName) + "\Locale\" + IO.Path.GetFileName(sName)

        If IO.File.Exists(sName) Then
            Dim fsKey As New System.IO.StreamReader(sName)
            While Not fsKey.EndOfStream
                sKey = fsKey.ReadLine
                iIndex = sKey.IndexOf("|||")
                ' An index of 0 means an empty key, so a line starting with "|||" is skipped. An
                ' empty form title is written out that way and dropped again on load.
                If (iIndex > 0) Then
                    ' Splits at the first "|||", so the value keeps any later "|||" and a key
                    ' containing "|||" is read back shorter.
                    sValue = sKey.Substring(iIndex + 3)
                    sKey = sKey.Substring(0, iIndex)
                    If sKey.Length > 0 Then
                        If Not _Dict.ContainsKey(sKey) Then
                            _Dict.Add(sKey, sValue)
                        Else
                            ' When a key appears twice in the file, the later line wins.
                            _Dict(sKey) = sValue
                        End If
                    End If
                End If
            End While
            fsKey.Close()
        End If
    End Sub
End Class

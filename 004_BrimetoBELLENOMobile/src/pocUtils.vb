' Collects general helpers for a Windows Mobile forms program: screen-shape checks, path and
' extension slicing, file operations that report failure through a return value and often a
' message box, an upper-cased NAME=value settings text file, comma-field extraction and
' replacement, brace-tag and URL parameter parsing, registry access, sound playback and date
' formatting. The module keeps no shared state beyond the RADIAN constant, so calls may come in
' any order. Several helpers build on each other: GetSetting counts lines with GetCharCount,
' mkunique splits names with extChange and jext, SelectResources combines isVGA, GetAppPath and
' CopyMultipleFiles (which names its copies with jfen), and isUSStyleDate reads fields with ef.
Option Strict Off

Imports System.IO
Imports Microsoft.Win32

Module pocUtils
    ''' <summary>
    ''' Binds the Windows CE PlaySound export in CoreDll.dll; PlaySoundFile is its only caller in
    ''' this module.
    ''' </summary>
    Private Declare Function WCE_PlaySound Lib "CoreDll.dll" Alias "PlaySound" (ByVal szSound As String, _
        ByVal hMod As IntPtr, ByVal flags As Int32) As Int32

    ''' <summary>
    ''' Degrees in one radian (180 divided by pi): multiply an angle in radians by it to get
    ''' degrees, divide by it to go back.
    ''' </summary>
    Public Const RADIAN As Double = 57.2957795130823

    Public Function isVGA() As Boolean
        ' Either side being 640 pixels counts, so a 480x640 portrait screen and a 640x480
        ' landscape one both give True, while 240x320 gives False.
        If (Screen.PrimaryScreen.Bounds.Width = 640) Then Return True
        If (Screen.PrimaryScreen.Bounds.Height = 640) Then Return True
        Return False
    End Function

    Public Function isPortrait() As Boolean
        With Screen.PrimaryScreen.Bounds
            ' A square screen is not taller than it is wide, so it reports False.
            If .Height > .Width Then Return True
        End With
        Return False
    End Function

#Region "File functions"
    'Extract filename from filepath (Just File Name)
    Public Function jfn(ByVal strFile As String) As String
        Dim iSlash As Integer
        Dim iDot As Integer
        Dim sName As String

        ' Uses the first dot after the last backslash or slash: "\My Documents\map.v1.csv" gives "map".
        iSlash = Math.Max(InStrRev(strFile, "\"), InStrRev(strFile, "/"))
        iDot = InStr(iSlash + 1, strFile, ".")
        ' With no dot after the last separator the name runs to the end of the string:
        ' "\Maps\readme" gives "readme".
        If iDot = 0 Then iDot = strFile.Length + 1
        sName = Mid(strFile, iSlash + 1, iDot - iSlash - 1)
        jfn = sName
    End Function

    Public Function jfen(ByVal sFile As String) As String
        ' Only the backslash counts as a separator here, unlike jfn and jdn; with none,
        ' LastIndexOf gives -1 and Substring(0) returns the whole string, so "a/b.txt" comes back
        ' unchanged.
        Dim i As Integer = sFile.LastIndexOf("\")
        Return sFile.Substring(i + 1)
    End Function

    Public Function jdn(ByVal strFile As String) As String
        Dim iSlash As Integer
        Dim sDir As String

        sDir = ""
        iSlash = Math.Max(InStrRev(strFile, "\"), InStrRev(strFile, "/"))
        ' "\Maps\a.txt" gives "\Maps"; a name with no backslash or slash gives "".
        If iSlash > 0 Then sDir = Mid(strFile, 1, iSlash - 1)
        jdn = sDir

    End Function
    Public Function jext(ByVal strFile As String) As String
        Dim iDot As Integer
        Dim sExt As String

        sExt = ""
        ' Takes the last dot anywhere in the path and returns what follows it, without the dot:
        ' "map.v1.csv" gives "csv" and a name with no dot gives "". A dot in a folder name counts
        ' too, so "\my.dir\log" gives "dir\log".
        iDot = InStrRev(strFile, ".")
        If iDot > 0 Then sExt = strFile.Substring(iDot)
        jext = sExt

    End Function

    Public Function extChange(ByVal strFile As String, ByVal strNewExt As String) As String
        Dim iDot As Integer

        ' A path with no dot gives an empty string, not the input. Otherwise the new extension
        ' replaces everything after the last dot and the dot is kept: ("a.txt", "csv") gives
        ' "a.csv", while an empty new extension drops the dot too and gives "a".
        extChange = ""
        iDot = InStrRev(strFile, ".")
        If iDot > 0 Then
            If strNewExt <> "" Then
                extChange = Mid(strFile, 1, iDot) & strNewExt
            Else
                extChange = Mid(strFile, 1, iDot - 1)
            End If
        End If
    End Function

    Public Function PBinstr(ByVal str1 As String, ByVal strFind As String) As Integer
        ' Case-insensitive InStr: returns the 1-based position of the first match, or 0 when there
        ' is none.
        PBinstr = InStr(UCase(str1), UCase(strFind))
    End Function

    Public Function PBdbl(ByVal s As String) As Double
        Try
            ' Val reads the leading number and stops at the first character it can't use, always
            ' with a dot as the decimal point: "12.5km" gives 12.5 and "abc" gives 0. Anything
            ' that throws also yields 0.
            PBdbl = Val(s)
        Catch ex As Exception
            PBdbl = 0
        End Try
    End Function

    Public Function pbFileKill(ByVal sFile As String) As String
        'does not give an error if file doesn't exist
        Dim i As Integer = 0
        Try
            If Not System.IO.File.Exists(sFile) Then Return True
            i = 1
            System.IO.File.Delete(sFile)
            i = 2
            If System.IO.File.Exists(sFile) Then Return False
            i = 3
            Return True
        Catch ex As Exception
            MsgBox("Unable to del:" & i & vbCrLf & sFile)
            Return False
        End Try
    End Function

    Public Function pbKillFolder(ByVal strFolder As String) As Boolean
        Try
            ' The True argument removes the contents recursively; a missing folder or any other
            ' exception yields False rather than an error.
            System.IO.Directory.Delete(strFolder, True)
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    Public Function pbmkDir(ByVal sFolder As String) As Boolean
        ' An existing folder short-cuts to True; CreateDirectory also builds any missing parent
        ' folders.
        If System.IO.Directory.Exists(sFolder) Then Return True
        Try
            System.IO.Directory.CreateDirectory(sFolder)
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    Public Function pbfilelen(ByVal sFile As String) As Long
        Dim fi As System.IO.FileInfo

        ' -1 marks a missing file so it can't be mistaken for an empty file of length 0.
        If System.IO.File.Exists(sFile) = False Then Return -1
        fi = New System.IO.FileInfo(sFile)
        Return fi.Length
    End Function

    Public Function pbFileMove(ByVal sSource As String, ByVal sTarget As String) As String
        ' i tracks the step reached for the failure message. The target is deleted first because
        ' File.Move throws when the destination exists; the recheck after deleting catches a
        ' target that didn't go away.
        Dim i As Integer = 0
        Try
            If Not System.IO.File.Exists(sSource) Then Return False
            i = 1
            'If target already exists, delete it
            If System.IO.File.Exists(sTarget) Then System.IO.File.Delete(sTarget)
            i = 2
            If System.IO.File.Exists(sTarget) Then Return False
            i = 3
            System.IO.File.Move(sSource, sTarget)
            i = 4
        Catch ex As Exception
            MsgBox("Unable to move:" & i & vbCrLf & sSource & vbCrLf & sTarget)
            Return False
        End Try
        Return True
    End Function

    Public Function pbFileCopy(ByVal sSource As String, ByVal sTarget As String) As Boolean
        ' Follows the same steps as pbFileMove but leaves the source in place. The old target is
        ' deleted before File.Copy runs, so if the copy then fails the old target is already gone.
        Dim i As Integer = 0
        Try
            If Not System.IO.File.Exists(sSource) Then Return False
            i = 1
            'If target already exists, delete it
            If System.IO.File.Exists(sTarget) Then System.IO.File.Delete(sTarget)
            i = 2
            If System.IO.File.Exists(sTarget) Then Return False
            i = 3
            System.IO.File.Copy(sSource, sTarget)
            i = 4
        Catch
            MsgBox("Unable to copy:" & i & vbCrLf & sSource & vbCrLf & sTarget)
            Return False
        End Try
        Return True
    End Function


    Public Function mkunique(ByVal strFile As String) As String
        Dim strT As String
        Dim i As Integer
        Dim strNewFile As String

        mkunique = ""
        i = 1
        strT = extChange(strFile, "")
        Dim sExt As String = "." & jext(strFile)
        ' When the last dot isn't after the last separator, the name has no extension or the dot
        ' sits in a folder name. The whole path is then the stem and nothing is appended after the
        ' number.
        If InStrRev(strFile, ".") <= Math.Max(InStrRev(strFile, "\"), InStrRev(strFile, "/")) Then
            strT = strFile
            sExt = ""
        End If
        ' Numbering always starts at 1, even if strFile itself doesn't exist: "\Data\log.txt"
        ' tries "\Data\log(1).txt", then "\Data\log(2).txt", and returns the first that is free.
        ' The loop has no upper limit.
        Do
            strNewFile = strT & "(" & i & ")" & sExt
            i += 1
            If Not System.IO.File.Exists(strNewFile) Then
                mkunique = strNewFile
                Exit Do
            End If
        Loop

    End Function
#End Region

#Region "Time/Date - Formatted"
    'Month name abbreviations - Standard since qbasic
    Private Function MonthName(ByVal iMon As Integer) As String
        ' Any month outside 1 to 12 gives an empty string.
        MonthName = ""
        Select Case iMon
            Case 1 : MonthName = "JAN"
            Case 2 : MonthName = "FEB"
            Case 3 : MonthName = "MAR"
            Case 4 : MonthName = "APR"
            Case 5 : MonthName = "MAY"
            Case 6 : MonthName = "JUN"
            Case 7 : MonthName = "JUL"
            Case 8 : MonthName = "AUG"
            Case 9 : MonthName = "SEP"
            Case 10 : MonthName = "OCT"
            Case 11 : MonthName = "NOV"
            Case 12 : MonthName = "DEC"
        End Select
    End Function

    Public Function ShortDate() As String
        'Format is ddMON - like 04JAN
        Return Format(Now.Day, "00") & MonthName(Now.Month)
    End Function

    ''' <summary>
    ''' Now.Hour runs from 0 to 23, so times use the 24-hour clock: five past two in the afternoon
    ''' gives "14:05".
    ''' </summary>
    Public Function StandardTime() As String
        'Format is hh:mm
        Return Format(Now.Hour, "00") & ":" & Format(Now.Minute, "00")
    End Function

    Public Function ShortDateYear() As String
        'Format is ddMON - like 04JAN2004
        Return Format(Now.Day, "00") & MonthName(Now.Month) & Now.Year
    End Function
#End Region

    ''' <summary>
    ''' Always three decimals, rounded: 2.5 gives "2.500" and 1.23456 gives "1.235". The decimal
    ''' separator follows the current culture.
    ''' </summary>
    Public Function fn(ByVal d As Double) As String
        'formatted number - 3 decimals
        fn = Format(d, "0.000")
    End Function

#Region "Ini file Get/Set - Note the \r\n needed at end of file, if you write with this call, no problem!"
    ''' <summary>
    ''' Rewrites the whole file: it reads all the text, replaces or appends one NAME=value line,
    ''' then overwrites the file. Names are upper-cased before both the search and the write, so
    ''' GetSetting finds them whatever case the caller uses, but a name typed in lower case directly
    ''' in the file is not matched. Errors show a message box and are not rethrown.
    ''' </summary>
    Public Sub SetSetting(ByVal strSetting As String, ByVal strSetTo As String, ByVal strSettingFile As String)
        'Insert or Update Setting in ini file

        'Open file for reading
        Try
            Dim strT As String
            If File.Exists(strSettingFile) Then
                Dim objReader As New StreamReader(strSettingFile)
                strT = objReader.ReadToEnd
                objReader.Close()
            Else : strT = ""
            End If

            'Search for the setting and find location of the line end following it
            strSetting = strSetting.ToUpper
            Dim iStart, iEnd As Integer
            Dim strNew As String
            ' Prefixing CRLF lets a name on the first line match like any other and stops "XB="
            ' from matching "B=". Because the prefix is two characters long, the found index is
            ' where the line starts in strT itself: in "A=1\r\nB=2\r\n" the name B gives 5.
            iStart = (vbCrLf & strT).IndexOf(vbCrLf & strSetting & "=")
            Dim s As String
            If iStart <> -1 Then
                'Setting already exists - change it 
                iEnd = strT.IndexOf(vbCrLf, iStart + 1)
                strNew = strT.Substring(0, iStart)
                strNew += strSetting & "=" & strSetTo & vbCrLf
                strNew += strT.Substring(iEnd + 2)
            Else
                'Add the Setting
                If Not strT.EndsWith(vbCrLf) Then strT = strT & vbCrLf
                strNew = strT & strSetting & "=" & strSetTo & vbCrLf
            End If
            'Open the file for writing
            'Write new line at end of CFG file
            Dim objWriter As New System.IO.StreamWriter(strSettingFile)
            objWriter.Write(strNew)
            objWriter.Close()

        Catch
            MsgBox("Err Writing Setting:" & Err.Description)
        End Try
    End Sub
    ''' <summary>
    ''' Returns the value after NAME= on the matching line, or "" when the file is missing, the name
    ''' isn't found or the read fails. The name must be at the start of a line.
    ''' </summary>
    Public Function GetSetting(ByVal strSetting As String, ByVal strSettingFile As String, Optional ByRef ln As Integer = -1) As String
        'if the setting is found, then the line number is also provided 
        Dim strT As String

        Try
            If Not File.Exists(strSettingFile) Then Return ""
            Dim objReader As New StreamReader(strSettingFile)
            strT = vbCrLf & objReader.ReadToEnd  'For beginning of file
            objReader.Close()

            'Search for the setting and find location of the line end following it
            strSetting = strSetting.ToUpper
            Dim i As Integer = strT.IndexOf(vbCrLf & strSetting & "=")
            If i <> -1 Then
                'Found...
                i += 2
                ' i now points at the name itself. With "\r\nA=1\r\nB=22\r\n" and B, i is 7 and j
                ' is 11, so the value starts at 9 and is 2 characters long: "22".
                Dim j As Integer = strT.IndexOf(vbCrLf, i + 1)
                GetSetting = strT.Substring(i + strSetting.Length + 1, j - i - (strSetting.Length + 1))

                'If line number requested - report it:
                If ln > -1 Then
                    ' Counts the line feeds before the name. The CRLF added in front counts as
                    ' one, so the first line reports 1 and line numbers are 1-based. The caller
                    ' must pass a value of 0 or more by reference to receive it.
                    ln = GetCharCount(strT.Substring(0, i), vbLf)
                End If
                Return GetSetting
            End If

        Catch
            MsgBox("Err reading Setting:" & Err.Description)
        End Try

        'Not found
        Return ""
    End Function
#End Region

    ''' <summary>
    ''' Busy-waits while pumping Windows messages through DoEvents, so the form keeps repainting and
    ''' handling input. Elapsed time comes from DateDiff in whole seconds and is compared with
    ''' dSecs; changing the device clock during the wait changes its length.
    ''' </summary>
    Public Sub PauseForSecs(ByVal dSecs As Double)
        Dim i As Integer
        Dim tm As Date
        tm = Now()
        Do
            Application.DoEvents()
        Loop Until DateDiff(DateInterval.Second, tm, Now()) >= dSecs
    End Sub

    Public Function RemoveDigits(ByVal str As String) As String
        Dim s As String = ""
        Dim i, l As Integer
        Dim c As String

        l = Len(str)
        For i = 1 To l
            c = Mid(str, i, 1)
            ' Character codes 48 to 57 are the ASCII digits 0 to 9, so "A12B" gives "AB"; every
            ' other character is kept.
            If Asc(c) < 48 Or Asc(c) > 57 Then s = s & c
        Next

        Return s
    End Function

#Region "CSV Field functions"
    ''' <summary>
    ''' Fields are counted from 0 by walking delimiter positions with InStr. Quotes are not special,
    ''' so a comma inside quotes still splits. A line with fewer delimiters than iField gives "".
    ''' </summary>
    Public Function ef(ByVal iField As Integer, ByVal strline As String, _
             Optional ByVal delim As String = ",") As String
        'extract csv field: iField is the field number (starting at 0)
        'default delimiter is the comma
        Dim iEnd As Long        'end of csv field
        Dim iStart As Integer   'start of csv field
        Dim i As Integer

        iStart = 0
        For i = 1 To iField
            iStart = InStr(iStart + 1, strline, delim)
            If iStart = 0 Then GoTo skip
        Next

        ' For ef(2, "a,bb,c,d") the loop stops at the second comma (5) and the next comma is at 7,
        ' so Mid(6, 1) gives "c". The last field has no closing delimiter, so its end is taken as
        ' one past the string.
        iEnd = InStr(iStart + 1, strline, delim)
        If iEnd = 0 Then iEnd = Len(strline) + 1

        ef = (Mid(strline, iStart + 1, CInt(iEnd - iStart - 1)))
        Return ef
skip:
        Return ""
    End Function

    Public Function nef(ByVal iField As Integer, ByVal strline As String) As Double
        ' Only commas are used; a missing or non-numeric field gives 0 through Val.
        Return Val(ef(iField, strline, ","))
    End Function

    Public Function ReplaceField(ByVal fieldnum As Integer, ByVal strWhole As String, _
        ByVal strNew As String, Optional ByVal delim As String = ",") As String

        Dim iStart, iEnd, i As Integer
        Dim s As String

        ' Defaults to the untouched line, so a field past the end leaves it unchanged.
        ReplaceField = strWhole
        iStart = 0
        For i = 1 To fieldnum
            iStart = InStr(iStart + 1, strWhole, delim)
            If iStart = 0 Then Exit Function
        Next

        iEnd = InStr(iStart + 1, strWhole, delim)
        ' For ReplaceField(1, "a,bb,c", "X") the start is the first comma (2) and the end is the
        ' next comma (5), so "a," & "X" & ",c" gives "a,X,c". For the last field there is no end
        ' delimiter, and nothing is appended after the new text.
        ReplaceField = Mid(strWhole, 1, iStart) & strNew
        If iEnd <> 0 Then ReplaceField = ReplaceField & Mid(strWhole, iEnd)

    End Function

    Public Function ReplaceFieldex(ByVal fieldnum As Integer, ByVal wholestr As String, _
    ByVal strReplacement As String, ByVal bAllowFieldLenChange As Boolean) As Object
        'Version to replace field in comma delimited string
        Dim iStart, iEnd, i As Integer
        Dim s, strField As String

        ' Unlike ReplaceField, a missing field gives "" rather than the original line, and only
        ' commas are used.
        ReplaceFieldex = ""
        s = strReplacement
        iStart = 0
        For i = 1 To fieldnum
            iStart = InStr(iStart + 1, wholestr, ",")
            If iStart = 0 Then Exit Function
        Next

        iEnd = InStr(iStart + 1, wholestr, ",")
        If iEnd = 0 Then iEnd = Len(wholestr) + 1
        strField = Mid(wholestr, iStart + 1, (iEnd - iStart - 1))
        ' Fixed-length mode keeps every later field at the same character position: replacing
        ' "bbb" in "a,bbb,c" with "XYZW" gives "a,XYZ,c", and with "X" gives "a,X  ,c".
        If Not bAllowFieldLenChange Then
            'Cut a longer replacement to the field length
            If Len(strField) < Len(s) Then s = Mid$(s, 1, Len(strField))
            'Pad a shorter replacement to the field length
            If Len(strField) > Len(s) Then s = s & Space(Len(strField) - Len(s))
        End If
        ReplaceFieldex = Mid(wholestr, 1, iStart) & s & Mid(wholestr, iEnd)

    End Function
#End Region

    Public Function GetURLparam(ByVal sURL As String, ByVal sParam As String) As String
        Dim sRet As String = ""

        ' The name must follow an ampersand, so a parameter directly after "?" is not found. The
        ' search is case-insensitive, but the value keeps its original case and is not decoded:
        ' "p?a=1&B=Two&c=3" with "b" gives "Two".
        sParam = "&" & sParam.ToUpper & "="
        Dim i As Integer = sURL.ToUpper.IndexOf(sParam)
        If i <> -1 Then
            i += sParam.Length

            Dim j As Integer = sURL.IndexOf("&", i)
            If j = -1 Then j = sURL.Length
            sRet = sURL.Substring(i, j - i)
        End If

        Return sRet
    End Function

    Public Function GetMessageTag(ByVal sLine As String, ByVal sTag As String) As String
        Dim sRet As String
        If sTag = "" Then
            'no Tag specified - so we want first field
            'this is the complicated one - because we walk "backwards" through the string
            Dim i, j, k As Integer
            ' The first field is the untagged text between the last closing brace before the last
            ' opening brace and that opening brace: in "{A:1}hello{B:2}", j is 10 and k becomes 5,
            ' giving "hello". Text before any brace gives "" because no closing brace precedes it.
            j = sLine.LastIndexOf("{")
            If j = -1 Then Return ""        'no url fields
            k = sLine.Substring(0, j).LastIndexOf("}")
            If k = -1 Then Return ""        'no end of preceding field
            k = k + 1
            sRet = sLine.Substring(k, j - k)
        Else
            'explicit tag specified
            Dim i, j As Integer
            ' Case-insensitive search for "{TAG:". Skipping the tag length plus two characters
            ' lands just after the colon, and the value runs to the next closing brace: "{B:2}"
            ' with "b" gives "2".
            i = sLine.ToUpper.IndexOf("{" & sTag.ToUpper & ":")
            If i = -1 Then Return ""
            i = (i + sTag.Length + 2)
            j = sLine.IndexOf("}", i)
            If j = -1 Then Return ""
            sRet = sLine.Substring(i, j - i)
        End If
        Return sRet
    End Function

    Public Function GetAppPath() As String
        'Returns the path to the currently executing exe - WITHOUT\
        'standard pocket pc - where is my app
        Dim strPath As String
        ' Uses the folder of the first module of the running assembly, which is where the
        ' executable sits.
        strPath = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().GetModules()(0).FullyQualifiedName)
        strPath.Trim("\"c)
        Return strPath
    End Function

    Public Function GetMyDocsFolder() As String
        'Returns the FOLDER for docmuments (\MyDocuments) - WITHOUT \
        'standard pocket pc - where is my documnets folder on pocketpc for this app
        Dim di As New System.IO.DirectoryInfo(Environment.GetFolderPath(Environment.SpecialFolder.Personal))
        ' Only the personal folder's own name is kept and placed under the root, so a personal
        ' folder nested deeper would lose its parent folders in the result.
        Return "\" & di.Name   '"My Documents"
    End Function

    Public Function SetBELLENORegistry(ByVal sItem As String, ByVal sVal As String, Optional ByVal bAllowOverwrite As Boolean = True) As Boolean
        SetBELLENORegistry = False
        Try
            Dim key As Microsoft.Win32.RegistryKey
            ' Opens the application's key under the current user for writing and creates it when
            ' absent, so the first write also works when the key doesn't exist yet.
            key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Brimeto\BELLENO", True)
            If key Is Nothing Then
                key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\Brimeto\BELLENO")
            End If
            ' With overwriting off, an existing value longer than two characters is kept and False
            ' is returned. A missing value (CStr of Nothing is "") or one of up to two characters
            ' is replaced, so "ab" is overwritten but "abc" is not.
            If bAllowOverwrite = False Then
                'While strings with LEN<2 are allowed - they are treated as not found
                If Len(CStr(key.GetValue(sItem))) > 2 Then
                    'everything is ok - just not setting
                    key.Close()
                    key = Nothing
                    Return False
                End If
            End If
            key.SetValue(sItem, sVal)
            key.Close()
            key = Nothing
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A missing key or value gives "", since CStr turns the Nothing from GetValue into an empty
    ''' string; any exception also gives "".
    ''' </summary>
    Public Function GetBELLENORegistry(ByVal sItem As String) As String
        Try
            Dim val, strUserName As String
            Dim key As Microsoft.Win32.RegistryKey
            key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Brimeto\BELLENO", True)
            If key Is Nothing Then
                Return ""
            End If
            val = CStr(key.GetValue(sItem))
            key.Close()
            key = Nothing
            Return val
        Catch
            Return ""
        End Try
    End Function

    Public Function StartNewApp(ByVal strEXE As String, ByVal strArg As String) As Boolean
        ' A missing executable fails early without a message. Process.Start returns as soon as the
        ' program is launched, without waiting for it.
        If Not File.Exists(strEXE) Then Return False
        Dim startInfo As ProcessStartInfo = New ProcessStartInfo()
        startInfo.FileName = strEXE
        startInfo.Arguments = strArg
        Try
            Process.Start(startInfo)
        Catch
            MsgBox("Error Starting App")
            Return False
        End Try
        Return True
    End Function

    Public Sub WriteSingleLineFile(ByVal sFile As String, ByVal sLine As String, Optional ByVal bAppend As Boolean = False)
        'Write a file containing a single line. If it exists - delete it first
        'If the file doeesn't exist - append has no meaning
        If Not File.Exists(sFile) Then bAppend = False

        ' Appending happens only when asked for and the file exists; otherwise the StreamWriter
        ' overwrites any existing file. WriteLine adds a line terminator after sLine.
        Dim objWriter As System.IO.StreamWriter
        Try
            objWriter = New System.IO.StreamWriter(sFile, bAppend)
        Catch
            MsgBox("SingleLineWriteFileErr:" & sFile)
            Exit Sub
        End Try

        ' Write errors are swallowed after the writer is closed; only a failure to open shows a
        ' message.
        Try
            objWriter.WriteLine(sLine)
            objWriter.Close()
        Catch
            objWriter.Close()
        End Try

        objWriter = Nothing
    End Sub

    Public Function ReadCompleteFile(ByVal sFile As String) As String
        'Returns entire file
        If Not File.Exists(sFile) Then Return ""
        Dim objReader As System.IO.StreamReader

        ' A missing file returns "" silently, while a failure to open shows a message. Errors
        ' during ReadToEnd are outside the Try and reach the caller.
        Try
            objReader = New StreamReader(sFile)
        Catch
            MsgBox("ReadCompleteFile:" & sFile)
            Return ""
        End Try
        ReadCompleteFile = objReader.ReadToEnd
        objReader.Close()
        objReader = Nothing

    End Function

#Region "Play sound"
    Public Sub PlaySoundFile(ByVal soundFile As String)
        'WAV file can be windows media or windows mobile
        Dim result As Int32

        result = WCE_PlaySound(soundFile, IntPtr.Zero, 131072)

    End Sub
#End Region

    Public Function myEnglishDate(ByVal d As Date) As String
        ' Built piece by piece so the separator is always a literal "/" whatever the culture: day
        ' 7 of month 6 gives "07/06/" followed by the four-digit year.
        myEnglishDate = d.ToString("dd") & "/" & d.ToString("MM") & "/" & d.ToString("yyyy")
    End Function

    Public Function myEnglishDateTime(ByVal d As Date) As String
        ' HH is the 24-hour clock, so the time part runs from 00:00:00 to 23:59:59.
        myEnglishDateTime = d.ToString("dd") & "/" & d.ToString("MM") & "/" & d.ToString("yyyy") & " " & _
                            d.ToString("HH") & ":" & d.ToString("mm") & ":" & d.ToString("ss")
    End Function

    Public Function GetFileCount(ByVal strPath As String, ByVal sPattern As String) As Integer
        'returns the file count matching the sPattern
        'sPattern = *.wav, for example
        Try
            ' Any error, such as a missing folder, gives 0, the same result as a folder with no
            ' matching files.
            Dim strFiles As String() = Directory.GetFiles(strPath, sPattern)
            Return strFiles.Length
        Catch ex As Exception
            Return 0
        End Try

    End Function

    Public Function GetCharCount(ByVal sStr As String, ByVal sChar As String) As Integer
        'Returns the number of times C occurs in sting S
        If sChar = "" Then Return 0
        Dim i As Integer = 0
        Dim j As Integer = sStr.IndexOf(sChar, 0)
        While j > -1
            i = i + 1
            ' The next search starts one character after the previous match, so overlapping
            ' matches count: "aaa" holds "aa" twice.
            j = sStr.IndexOf(sChar, j + 1)
        End While
        Return i
    End Function

    Public Function dist(ByVal x1 As Double, ByVal y1 As Double, _
                              ByVal x2 As Double, ByVal y2 As Double) As Double
        'return the distance between two x/y coordinates
        Dim dx, dy As Double
        dx = x1 - x2
        dy = y1 - y2
        dist = Math.Sqrt(dx * dx + dy * dy)
        Return dist
    End Function

    ''' <summary>
    ''' Opens the key read-only in the chosen hive; a missing key or value, or any exception, gives
    ''' "".
    ''' </summary>
    Public Function GetRegistry(ByVal bMachine As Boolean, ByVal sKey As String, ByVal sValue As String) As String
        'If bMachine = True then CurrentMachine else CurrentUser
        GetRegistry = ""
        Try
            Dim key As Microsoft.Win32.RegistryKey = Nothing
            If bMachine Then
                key = Registry.LocalMachine.OpenSubKey(sKey, False)
            End If
            If Not bMachine Then
                key = Registry.CurrentUser.OpenSubKey(sKey, False)
            End If
            If Not key Is Nothing Then
                GetRegistry = CStr(key.GetValue(sValue))    'object
                key.Close()
                key = Nothing
            End If
        Catch

        End Try
    End Function

    Public Function GetDeviceName() As String
        ' Reads the DeviceModel value under the ActiveSync key in the local machine hive, and
        ' gives "" if it isn't there.
        Return GetRegistry(True, "Software\Microsoft\ActiveSync", "DeviceModel")
    End Function

    ''' <summary>
    ''' Overwrites files of the same name in sTarget. Errors from GetFiles or Copy are not caught
    ''' and reach the caller.
    ''' </summary>
    Private Sub CopyMultipleFiles(ByVal sSource As String, ByVal sPattern As String, ByVal sTarget As String)
        'Copy all the files that match pattern from source to target
        Dim sFiles() As String
        sFiles = System.IO.Directory.GetFiles(sSource, sPattern)
        For Each s As String In sFiles
            System.IO.File.Copy(s, sTarget & "\" & jfen(s), True)
        Next
    End Sub

    Public Sub SelectResources()
        'Copies proper resources for QVGA or VGA 
        Dim sFolder As String = "QVGA"
        If isVGA() Then sFolder = "VGA"
        ' Copies the VGA or QVGA set up one level into Resources itself, replacing earlier copies,
        ' so whichever set was copied last is the one in place.
        CopyMultipleFiles(GetAppPath & "\Resources\" & sFolder, "*.*", GetAppPath & "\Resources")
    End Sub

    ''' <summary>
    ''' Replaces path separators, wildcards, the colon, the dot and the space with underscores, so
    ''' pass a name without its extension: "my map.v1" gives "my_map_v1" and sets bChanged.
    ''' </summary>
    Public Function ValidateFileNameChars(ByVal strFile As String, ByRef bChanged As Boolean) As String

        Dim s As String = strFile
        bChanged = False
        s = s.Replace("\", "_")
        s = s.Replace("*", "_")
        s = s.Replace("?", "_")
        s = s.Replace(":", "_")
        s = s.Replace("/", "_")
        s = s.Replace(".", "_")
        s = s.Replace(" ", "_")
        If s <> strFile Then bChanged = True
        Return s
    End Function

    Private Function isUSStyleDate() As Boolean
        'returns TRUE if date reported as Tuesday, June 7, 2005
        'rather than Tuesday, 7 June, 2005
        Dim s As String = Now().ToLongDateString.Trim
        ' When the long date contains commas, the first field is used unless it has no space (as
        ' with a lone weekday), in which case the second field is used instead. If that part
        ' starts with a digit, the day comes before the month and False is returned.
        Dim t As String = s
        If s.IndexOf(",") > -1 Then
            t = ef(0, s, ",").Trim
            If t.IndexOf(" ") = -1 Then t = ef(1, s, ",").Trim
        End If
        If IsNumeric(t.Substring(0, 1)) Then Return False
        Return True
    End Function

End Module

Imports System.IO
Imports System.Globalization
Imports Microsoft.Win32
Imports Brimeto.BELLENO.Mobile
Imports Brimeto.BELLENO.Tools

''' <summary>
''' Hosts MapView in a 240x320 form. Commands typed into the box (or read from the file named on
''' the command line, one a line) drive it; "help" lists them. Options: --lang culture (the form's
''' texts come from 002's locale file), --mapserver address (the web map server setting).
''' </summary>
Module Program
    Private m_map As MapView
    Private m_status As Label

    <STAThread()>
    Sub Main(ByVal args() As String)
        Dim lang As String = "en-US"
        Dim script As String = Nothing
        For i As Integer = 0 To args.Length - 1
            If args(i) = "--lang" Then
                lang = args(i + 1) : i += 1
            ElseIf args(i) = "--mapserver" Then
                Registry.CurrentUser.CreateSubKey("Software\pridevik\Office").SetValue("mapserver", args(i + 1)) : i += 1
            Else
                script = args(i)
            End If
        Next

        Dim form As New Form With {.Text = "Map commands", .StartPosition = FormStartPosition.Manual, .Bounds = New Rectangle(0, 0, 240, 320)}
        m_map = New MapView With {.Bounds = New Rectangle(0, 0, 240, 250)}
        Dim box As New TextBox With {.Bounds = New Rectangle(0, 252, 180, 22)}
        Dim run As New Button With {.Text = "Run", .Bounds = New Rectangle(182, 251, 56, 24)}
        m_status = New Label With {.Text = "Type a command", .Bounds = New Rectangle(0, 278, 240, 40)}
        form.Controls.AddRange(New Control() {m_map, box, run, m_status})
        form.AcceptButton = run
        AddHandler run.Click, Sub() Execute(box.Text)
        AddHandler m_map.MapClickSet, AddressOf MapClicked
        AddHandler m_map.MapProgress, AddressOf MapProgress

        m_map.tps_bInternalSystemMenu = False
        m_map.tpsInit()
        Dim language As New Language(lang)
        language.Translate(form)

        If script IsNot Nothing Then
            AddHandler form.Shown, Sub()
                                       For Each line As String In File.ReadAllLines(script)
                                           Execute(line)
                                       Next
                                   End Sub
        End If
        Application.Run(form)
    End Sub

    Private Sub MapClicked(ByVal iPtId As Integer, ByVal x As Double, ByVal y As Double, ByVal iOver As Integer, ByVal strCode As String, ByVal bIsMulti As Boolean, ByVal iLinearID As Integer)
        Show(String.Format(CultureInfo.InvariantCulture, "click: point {0} {1} overlay {2} at {3:0.0},{4:0.0}", iPtId, strCode, iOver, x, y))
    End Sub

    ''' <summary>
    ''' Answers the map's request for a latitude and longitude: map units are taken as metres east
    ''' and north of 53N 2.5W.
    ''' </summary>
    Private Sub MapProgress(ByVal strMessage As String)
        If strMessage.StartsWith("REQXY2LL") Then
            Dim f() As String = strMessage.Split(","c)
            Dim lat As Double = 53 + Double.Parse(f(2), CultureInfo.InvariantCulture) / 111320.0
            Dim lng As Double = -2.5 + Double.Parse(f(1), CultureInfo.InvariantCulture) / (111320.0 * Math.Cos(lat * Math.PI / 180))
            m_map.tps_strLatLng = lat.ToString("0.000000", CultureInfo.InvariantCulture) & "," & lng.ToString("0.000000", CultureInfo.InvariantCulture)
        End If
    End Sub

    Private Sub Show(ByVal text As String)
        m_status.Text = text
        Console.WriteLine(text)
    End Sub

    Private Function N(ByVal s As String) As Double
        Return Double.Parse(s, CultureInfo.InvariantCulture)
    End Function

    Private Sub Execute(ByVal command As String)
        Dim a() As String = command.Trim().Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        If a.Length = 0 Then Return
        Try
            Select Case a(0).ToLowerInvariant()
                Case "overlay" ' overlay N file [min max]
                    m_overlayFiles(CInt(a(1))) = Path.GetFullPath(a(2))
                    m_map.tpsSetOverlay(CInt(a(1)), m_overlayFiles(CInt(a(1))), False, If(a.Length > 3, N(a(3)), 0), If(a.Length > 4, N(a(4)), 0))
                Case "csv" ' csv N file: import the file into overlay N
                    m_map.tpsLoadCSV(m_overlayFiles(CInt(a(1))), Path.GetFullPath(a(2)))
                    m_map.tpsRedraw()
                Case "point" ' point over id x y code
                    Show("point " & m_map.tpsAddMapPoint(CInt(a(1)), CInt(a(2)), N(a(3)), N(a(4)), 0, a(5)))
                Case "move" ' move over id x y
                    m_map.tpsMovePoint(CInt(a(1)), CInt(a(2)), N(a(3)), N(a(4)), 0)
                Case "delete" ' delete over id
                    m_map.tpsDelPoint(CInt(a(1)), CInt(a(2)))
                Case "text" ' text over id words...
                    m_map.tpsSetPointAnnotation(CInt(a(1)), CInt(a(2)), String.Join(" ", a, 3, a.Length - 3), False, 0)
                    m_map.tpsSetAnnotationOn(True)
                Case "newline" ' newline over
                    Show("line " & m_map.tpsGetNextLinearID(CInt(a(1))))
                Case "node" ' node over line x y code
                    Show("node " & m_map.tpsAddMapLinearNode(CInt(a(1)), -1, N(a(3)), N(a(4)), 0, a(5), CInt(a(2))))
                Case "closeline" ' closeline over CODE(n)
                    m_map.tpsCloseFeature(CInt(a(1)), a(2))
                Case "deleteline" ' deleteline over CODE(n)
                    m_map.tpsRemoveLinearFeature(CInt(a(1)), a(2))
                Case "info" ' info over id|CODE(n)
                    Dim pts As Integer, len, area, x, y, z As Double
                    If m_map.tpsGetFeatureGeoInfo(CInt(a(1)), a(2), pts, len, area, x, y, z) Then
                        Show(String.Format(CultureInfo.InvariantCulture, "{0} points, length {1:0.0}, area {2:0.0}, first {3:0.0},{4:0.0}", pts, len, area, x, y))
                    Else
                        Show("not found")
                    End If
                Case "select" ' select over id [line]
                    Show("selected " & m_map.tpsSetSelected(CInt(a(1)), a.Length > 3, CInt(a(2))))
                Case "zoomin" : m_map.tpsZoomIn()
                Case "zoomout" : m_map.tpsZoomOut()
                Case "zoomover" : m_map.tpsZoomToOverlay(CInt(a(1)))
                Case "centre" ' centre x y [width]
                    m_map.tpsSetMapCentre(N(a(1)), N(a(2)), If(a.Length > 3, N(a(3)), -1))
                Case "where"
                    Dim x1, y1, x2, y2 As Double
                    m_map.tpsGetMapExtents(x1, y1, x2, y2)
                    Show(String.Format(CultureInfo.InvariantCulture, "view {0:0.0},{1:0.0} to {2:0.0},{3:0.0}", x1, y1, x2, y2))
                Case "gps" ' gps x y
                    m_map.tpsSetGPS(N(a(1)), N(a(2)))
                Case "follow" ' follow on|off
                    m_map.tps_bCentreOnGPS = (a(1) = "on")
                Case "find" ' find over text
                    Show("found " & m_map.tpsBkgndFind(CInt(a(1)), String.Join(" ", a, 2, a.Length - 2), 0, 0))
                Case "demand" ' demand source distance: fetch web maps into a DEMAND overlay on each pan
                    m_map.tpsSetDemandSettings(CInt(a(1)), N(a(2)), False)
                Case "overlays" : m_map.tpsShowOverlayDef()
                Case "redraw" : m_map.tpsRedraw()
                Case Else
                    Show("overlay, csv, point, move, delete, text, newline, node, closeline, deleteline, info, select, zoomin, zoomout, zoomover, centre, where, gps, follow, find, demand, overlays, redraw")
            End Select
        Catch ex As Exception
            Show("error: " & ex.Message)
        End Try
    End Sub

    Private m_overlayFiles As New Dictionary(Of Integer, String)
End Module

Imports System.IO
Imports Brimeto.BELLENO.Mobile

Public Class MapViewTests
    ''' <summary>
    ''' The folder sits under the system temp path and is shared by every test in this class.
    ''' </summary>
    Private ReadOnly m_folder As String = Path.Combine(Path.GetTempPath(), "mapviewtests")
    Private ReadOnly m_map As MapView

    Public Sub New()
        ' Each test gets a new instance of the class, so deleting and recreating the folder means
        ' each test starts with only STYLE.txt in it.
        If Directory.Exists(m_folder) Then Directory.Delete(m_folder, True)
        Directory.CreateDirectory(m_folder)
        File.WriteAllText(Path.Combine(m_folder, "STYLE.txt"), "'styles" & vbCrLf & "PPM-OK=P,16,32768,0,1,1,1,0,0,999,-1" & vbCrLf & "WELL=A,0,255,0,2,1,1,0,1,999,-1" & vbCrLf)
        m_map = New MapView()
        ' Points the engine's required-files folder at the temporary folder before tpsInit is
        ' called.
        m_map.tpsStartupOptions(MapView.enumSystemFolders.SETREQUIREDFILESFOLDER, m_folder)
        m_map.tpsInit()
    End Sub

    <Fact>
    Public Sub StyleSettingsAreReadAndWrittenByWholeKey()
        Dim styles As String = Path.Combine(m_folder, "STYLE.txt")
        Assert.Equal("P", m_map.tpsGetFeatureClassType("PPM-OK"))
        ' Looking up "WELL(4)" gives the type stored under WELL, so the bracketed suffix plays no
        ' part in the lookup.
        Assert.Equal("A", m_map.tpsGetFeatureClassType("WELL(4)"))
        ' Nothing is found for "OK" even though the key "PPM-OK" ends with it, so settings are
        ' matched by their whole key.
        Assert.Equal("", pocUtils.GetSetting("OK", styles))
        m_map.tpsSetFeatureClassType("OK", "S", 255, 2)
        ' For a new key, the written value starts with the type, then the fourth argument (2),
        ' then the third (255); the remaining fields are fixed as shown.
        Assert.Equal("S,2,255,0,3,1,1,0,1,999,-1", pocUtils.GetSetting("OK", styles))
        Assert.Equal("P,16,32768,0,1,1,1,0,0,999,-1", pocUtils.GetSetting("PPM-OK", styles))

        m_map.tpsSetFeatureClassType("PATH", "S", 65280, 3)
        Assert.Equal("S,3,65280,0,3,1,1,0,1,999,-1", pocUtils.GetSetting("PATH", styles))
        m_map.tpsSetFeatureClassType("WELL", "P", 16711680, 5)
        ' For the existing WELL key, the type and first two numbers are replaced, and the fifth
        ' field keeps its old 2 rather than the 3 that new keys get.
        Assert.Equal("P,5,16711680,0,2,1,1,0,1,999,-1", pocUtils.GetSetting("WELL", styles))
    End Sub

    <Fact>
    Public Sub OverlaysAndViewAreSentAsCommandStrings()
        Dim job As String = Path.Combine(m_folder, "points.job")
        ' Overlay 0 is bound to points.job, which is where the engine saves this overlay's points.
        m_map.tpsSetOverlay(0, job, True, 10, 500)
        m_map.tpsSetMapCentre(100.5, 200.25)
        Dim x, y As Double
        m_map.tpsGetMapCentre(x, y)
        Assert.Equal(100.5, x)
        Assert.Equal(200.25, y)

        ' With a third argument of 300, the extents stay centred on (1000, 2000) and span at least
        ' 300 on each axis.
        m_map.tpsSetMapCentre(1000, 2000, 300)
        Dim x1, y1, x2, y2 As Double
        m_map.tpsGetMapExtents(x1, y1, x2, y2)
        ' The third argument is xUnit's decimal precision, so the midpoint only has to match to 3
        ' places.
        Assert.Equal(1000.0, (x1 + x2) / 2, 3)
        Assert.Equal(2000.0, (y1 + y2) / 2, 3)
        Assert.True(x2 - x1 >= 300 AndAlso y2 - y1 >= 300)

        ' A point saved by the engine comes back with the overlay's file.
        Assert.Equal(7, m_map.tpsAddMapPoint(0, 7, 1.5, 2.5, 0, "PPM-OK"))
        ' The call returns the point ID 7, and the file line holds the ID, then x, y and z to
        ' three decimals, then the style key.
        Assert.Contains("7,1.500,2.500,0.000,PPM-OK", File.ReadAllText(job))
        m_map.tpsMovePoint(0, 7, 3, 4, 0)
        ' Moving the point rewrites the same ID's line with the new coordinates.
        Assert.Contains("7,3.000,4.000,0.000,PPM-OK", File.ReadAllText(job))
    End Sub

    <Fact>
    Public Sub ClearingAnOverlayEmptiesItsJobFileWhateverTheCaseOfItsExtension()
        ' The extension is written as ".Job" in mixed case on purpose.
        Dim job As String = Path.Combine(m_folder, "Site_Points.Job")
        m_map.tpsSetOverlay(0, job, False, 0, 0)
        m_map.tpsAddMapPoint(0, 1, 10, 10, 0, "PPM-OK")
        Assert.True(m_map.tpsClearOverlay(0))
        ' Clearing deletes the job file rather than leaving it empty.
        Assert.False(File.Exists(job))
        m_map.tpsAddMapPoint(0, 2, 20, 20, 0, "PPM-OK")
        ' The next point recreates the file, and it holds only that point, ending in CRLF.
        Assert.Equal("2,20.000,20.000,0.000,PPM-OK" & vbCrLf, File.ReadAllText(job))
    End Sub

    <Fact>
    Public Sub SelectionsAndLineGeometryAreReadBackFromTheEngineFiles()
        m_map.tpsSetOverlay(0, Path.Combine(m_folder, "pts.job"), False, 0, 0)
        m_map.tpsAddMapPoint(0, 1, 10, 10, 0, "PPM-OK")
        m_map.tpsAddMapPoint(0, 2, 20, 20, 0, "PPM-OK")
        ' Returns 2, one for each point ID in the array.
        Assert.Equal(2, m_map.tpsSetMultiSelected(0, False, 2, New Integer() {1, 2}))
        Dim selected() As MapView.ptID = Nothing
        Assert.Equal(2, m_map.tpsGetSelectedList(selected))
        ' The list is zero-based, so entry 1 is the second selection: point 2 on overlay 0.
        Assert.Equal(2, selected(1).iPtID)
        Assert.Equal(0, selected(1).iOver)

        Dim line As Integer = m_map.tpsGetNextLinearID(0)
        m_map.tpsAddMapLinearNode(0, -1, 0, 0, 0, "WELL", line)
        m_map.tpsAddMapLinearNode(0, -1, 4, 0, 0, "WELL", line)
        m_map.tpsAddMapLinearNode(0, -1, 4, 3, 0, "WELL", line)
        ' The feature is closed by the name form "WELL(id)", while tpsGetFeatureGeometry below
        ' looks it up by the bare ID string.
        m_map.tpsCloseFeature(0, "WELL(" & line & ")")
        Dim count As Integer, nodes() As MapView.pt3d = Nothing, ids() As Integer = Nothing, closed As Boolean
        Assert.True(m_map.tpsGetFeatureGeometry(0, line.ToString(), count, nodes, ids, closed))
        Assert.Equal(3, count)
        Assert.True(closed)
        Assert.Equal(4.0, nodes(2).x)
        Assert.Equal(3.0, nodes(2).y)
        Dim len, area, fx, fy, fz As Double
        Assert.True(m_map.tpsGetFeatureGeoInfo(0, "WELL(" & line & ")", count, len, area, fx, fy, fz))
        ' The closed triangle (0,0), (4,0), (4,3) has area 4 × 3 / 2 = 6.
        Assert.Equal(6.0, area, 3)
    End Sub

    <Fact>
    Public Sub GazetteerSearchMovesTheMapToTheEntry()
        Directory.CreateDirectory(Path.Combine(m_folder, "north"))
        ' Each gazetteer line is a name, x, y and a fourth number, and "GAS WELL 7" contains
        ' "WELL".
        File.WriteAllText(Path.Combine(m_folder, "base.GAZ"), "GAS WELL 7,205.0,185.0,50" & vbCrLf & "WELL,1.0,2.0,10" & vbCrLf)
        File.WriteAllText(Path.Combine(m_folder, "north", "north.GAZ"), "NORTH CELL,110.0,290.0,80" & vbCrLf)
        m_map.tpsSetOverlay(0, Path.Combine(m_folder, "base.job"), False, 0, 0)
        m_map.tpsSetOverlay(1, Path.Combine(m_folder, "other.job"), False, 0, 0)
        Dim x, y As Double

        Assert.True(m_map.tpsBkgndFind(0, "GAS WELL 7", -1, -1))
        ' "WELL" centres the map on (1, 2), the entry named exactly WELL, not on "GAS WELL 7"
        ' listed above it.
        Assert.True(m_map.tpsBkgndFind(0, "WELL", 0, 0))
        m_map.tpsGetMapCentre(x, y)
        Assert.Equal(1.0, x)
        Assert.Equal(2.0, y)
        ' This entry exists only in north/north.GAZ and is found through overlay 1; only its y of
        ' 290 is checked.
        Assert.True(m_map.tpsBkgndFind(1, "NORTH CELL", 0, 0))
        m_map.tpsGetMapCentre(x, y)
        Assert.Equal(290.0, y)
        Assert.False(m_map.tpsBkgndFind(0, "NO SUCH PLACE", 0, 0))
    End Sub
End Class

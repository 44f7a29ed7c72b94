Imports System.IO
Imports System.Reflection
Imports System.Net
Imports Microsoft.Win32
Imports Odyssey.CFCOM
Imports Brimeto.BELLENO.Tools
''' <summary>
''' Hosts the CEPlan1 map control and wraps its late-bound interface in tps-prefixed public methods.
''' Clicks, progress messages and redraw completion arrive through CEPlan1_ComEvent and leave as the
''' MapClickSet, MapProgress and RedrawComplete events. Set the required-files folder and the
''' licence key before tpsInit, because setRedrawCeplan reads gstrReqPath and giOwner.
''' </summary>
Public Class MapView
    ''' <summary>
    ''' A map coordinate triple. AddNewPoint passes x, y and z to the control's east, north and
    ''' level arguments.
    ''' </summary>
    Public Structure pt3d
        Public x As Double
        Public y As Double
        Public z As Double
    End Structure
    ''' <summary>
    ''' Pairs an overlay index with a point id. tpsGetSelectedList fills these from the
    ''' multi-selection file.
    ''' </summary>
    Public Structure ptID
        Public iOver As Integer
        Public iPtID As Integer
    End Structure
    ''' <summary>
    ''' Selects which start-up action tpsStartupOptions performs with its folder argument.
    ''' </summary>
    Public Enum enumSystemFolders
        SETREQUIREDFILESFOLDER
        SETTEMPFOLDER
        CLEARTEMPFOLDER
        PREVENTOVERLAYLOAD
    End Enum
    ''' <summary>
    ''' Degrees per radian. GetGoogleLevelExtent divides a latitude in degrees by it to get the
    ''' radians Math.Cos needs.
    ''' </summary>
    Private Const RADIAN = 180.0 / Math.PI
    ''' <summary>
    ''' A setting code only has meaning together with the entry point it goes through. For example,
    ''' 59 is sent as SETTEXTINSERTMARK through SetMapSetting and as SETSELECTCOLOR through
    ''' SetMapSetting2. Code 27 goes through SetMapSetting in tpsSetQuickDrawDist and through
    ''' SetMapSetting2 in tpsSetWindowingMode.
    ''' </summary>
    Private Const SETREDRAW As Integer = 25             'Set the redraw level (0-3)...
    Private Const DRAWHILITEMARK As Integer = 12        'Draw a highlight Mark...
    Private Const REDEFOVERLAYS As Integer = 2          'Redefine the overlays - Real redraw
    Private Const SETMAPCENTRE As Integer = 5           'Set the centre of the map...
    Private Const GETMAPCENTRE As Integer = 6           'Get the centre of the map...
    Private Const SETACTIVEEDGES As Integer = 13        'Set / Get Active Edges flag...
    Private Const SCALEDISPLAYMODE As Integer = 19      'Display map scale
    Private Const SETQUICKDRAWDIST As Integer = 27      'Set the quick draw distance
    Private Const NEXTSTRINGNUMBER As Integer = 48      'Works with LINEAR strings
    Private Const SETTEXTINSERTMARK As Integer = 59     'For Accepting a text class attribute
    Private Const GETEXTENTS As Integer = 72            'Get the current Map Extents
    Private Const FIXEDOVERLAYCOUNT As Integer = 80     'The First N Overlays are Fixed
    Private Const DUMPSTRING As Integer = 91            'Dump a linear feature

    Private Const CELOADFONTS As Integer = 11

    Private Const SETGPSXHAIR As Integer = 32           'Set GPS Xhair Graphic...

    Private Const SWITCHMOUSEFLAG As Integer = 27
    Private Const SETCOPYMSG As Integer = 28

    Private Const SETSATS As Integer = 36               'Set Number of Sats in View

    Private Const SETDEFSIZE As Integer = 40            'Set Font Heighr

    Private Const SETSELECTSHOWNODES As Integer = 58   'Should we show vertex nodes for selected linear objects
    Private Const REDEFSTYLES As Integer = 14           'Redefine the Styles and Colours
    ''' <summary>
    ''' These are base codes with the overlay number added, so overlay 3 is set with 103 and its
    ''' status with 1003. The value 1000 is also added to an overlay index for GetExtendedFeatInfo
    ''' in GetFullFeatureID. tpsRemoveOverlay sends 1000 plus the index as a REDEFOVERLAYS value.
    ''' </summary>
    Private Const SETOVERLAY As Integer = 100           '+N (N=Overlay, 0=<15) Set Overlay N
    Private Const SETOVERLAYSTATUS As Integer = 1000    '+N (N=Overlay, 0=<15) Set Overlay Status
    Private Const SETOVERLAYCNT As Integer = 3          'Set the Overlay count
    Private Const LOADVECTORLIB As Integer = 37         'Load an Emebbedded Vector Style File...
    Private Const SETANNOCOLOR As Integer = 60
    Private Const GRAYBKGND As Integer = 38
    Private Const ZOOMOVER As Integer = 15              'Zoom to upper left overlay

    Private Const SETMAPSCALE As Integer = 17

    Private Const GETOVERLAYINFO As Integer = 52

    Private Const SETNEXTSELECTIONINDEX As Integer = 55  '(0-->31)
    Private Const GETSELECTIONEXTENTS As Integer = 56

    Private Const SETJOBANNOON As Integer = 57

    Private Const SETSELECTCOLOR As Integer = 59         'Override the default Select Colour
    Private Const SETBKGNDHIGHTLIGHTENT As Integer = 60  'Highlight a background Search Result

    Private Const SETPENMODEICON As Integer = 61

    Private Const SETSOFTBUTTONFUNCTION As Integer = 62

    Private Const PREVENTOVERLAYRELOAD As Integer = 63

    Private Const SETAUTOHILIGHT As Integer = 64

    Public Const GETSNAPGRP As Integer = 69

    Public Const DRAWPENINRED As Integer = 71

    ''' <summary>
    ''' Read through GetMapSettingLong rather than sent. FindDemandOverlay and tpsSetOverlay use it
    ''' as the number of overlay slots.
    ''' </summary>
    Private Const GETOVERCOUNT As Integer = 1           'Return count of loaded overlays
    ''' <summary>
    ''' The folder of the running assembly, without a trailing backslash, set in New. gstrReqPath
    ''' defaults to its Required Files subfolder, which holds STYLE.txt and SYMBOLS.WSF.
    ''' </summary>
    Private gstrAppPath As String
    Private gstrReqPath As String
    Private gClickMode As Integer = 0 '0=Pt,1=Linear
    Private gbDebug As Boolean = False

    ''' <summary>
    ''' Demand mapping source (0 to 4, named in DemandSourceDesc) and target ground width. The
    ''' menus, btnOK_Click and tpsSetDemandSettings set them; RefreshDemandMapping reads them.
    ''' </summary>
    Private giWMSmode As Integer = 0
    Private gdWMSIdealDist As Double = 100.0
    ''' <summary>
    ''' When True, a REFRESHGM request asks the user before fetching. When False, it fetches at
    ''' once.
    ''' </summary>
    Private gbIntrinsicDemandMenu As Boolean = False

    ''' <summary>
    ''' Reply slot for the REQXY2LL request. doXYtoLL clears it, raises MapProgress and expects a
    ''' handler to write lat,lng here before RaiseEvent returns.
    ''' </summary>
    Public tps_strLatLng As String

    ''' <summary>
    ''' One-entry cache for tpsAddMapPoint: the last point code added and the style number the
    ''' control gave it, so a repeated code skips the style read-back.
    ''' </summary>
    Private gstrLastStyleAdded As String
    Private giLastStyleAdded As Integer
    ''' <summary>
    ''' The trace polygon that RedrawGhostPoly draws over the map: node count, whether to draw the
    ''' closing edge, and the nodes copied in tpsSetTracePoly.
    ''' </summary>
    Private giGhostNodeCnt As Integer = 0
    Private gbGhostClose As Boolean
    Private giGhostNodes() As pt3d

    ''' <summary>
    ''' Working folder for files exchanged with the control (mult.mrk, string.dmp, BATCH.CSV,
    ''' temp.tmp, gReq.txt). A TEMPDIR progress message replaces it.
    ''' </summary>
    Private gstrTemp As String = "\temp"

    ''' <summary>
    ''' Attribute text of the last background layer clicked. handleMyClick2Event clears it on every
    ''' click and rebuilds it; tpsGetClickedBackgroundAttribute returns it.
    ''' </summary>
    Private gstrLastBackgroundData As String
    ''' <summary>
    ''' When True, SYSMENU opens the built-in overlay dialog; otherwise the message is passed on
    ''' through MapProgress.
    ''' </summary>
    Public tps_bInternalSystemMenu As Boolean = True
    ''' <summary>
    ''' Chooses the upper-case GPS suffix in tpsSetGPS. GPSMENU toggles it.
    ''' </summary>
    Public tps_bCentreOnGPS As Boolean = True
    ''' <summary>
    ''' Set when centring is switched on, so the next real fix zooms the map to it once.
    ''' </summary>
    Private gbZoomOnNextGPS As Boolean = False

    ''' <summary>
    ''' Open only while batch mode is on. tpsAddMapPoint and tpsAddMapLinearNode write here instead
    ''' of to the control when their overlay equals giBatchOverlay, which is -1 when batch mode is
    ''' off.
    ''' </summary>
    Private gBatchWriter As StreamWriter
    '<enhancement>
    Private giBatchOverlay As Integer = -1
    '</enhancement>


    Private giNextBatchLinearID As Integer

    ''' <summary>
    ''' Owner number from tpsSetLicenceKey. setRedrawCeplan sends SETCOPYMSG when it is non-zero,
    ''' and merges document styles and sets selection styling only when it is 1.
    ''' </summary>
    Private giOwner As Integer = 0
    ''' <summary>
    ''' In web-service mode, tpsRedraw and tpsSetRedraw do nothing and setRedrawCeplan uses redraw
    ''' level -2.
    ''' </summary>
    Private gbWebServer As Boolean = False

    ''' <summary>
    ''' Counts GPS updates until the message panel is hidden. ShowMessage sets it to 3 and tpsSetGPS
    ''' decrements it.
    ''' </summary>
    Private giMessageOn As Integer = 0

    ''' <summary>
    ''' While gbGPSoff is set, tpsSetGPS drops positions until gdtTurnGPSOn has passed.
    ''' GoGetWMSmapping sets both around a download.
    ''' </summary>
    Private gbGPSoff As Boolean = False
    Private gdtTurnGPSOn As DateTime

    '   <enhancement - custom version of map host 210109>
    Private giTraceStyle As Integer = -1


    ''' <summary>
    ''' Each CEPlan1_ wrapper invokes the control member of that name by late binding. Calls that
    ''' produce a result mostly leave it in the jsCmd property, so a caller makes the call and then
    ''' reads CEPlan1_jsCmd straight after it.
    ''' </summary>
    Private Sub CEPlan1_SetMapSetting(ByVal iSetWhat As Integer, ByVal vSetTo As Object)
        CEPlan1.Invoke("SetMapSetting", InvokeFlags.cfMethod, iSetWhat, vSetTo)
    End Sub

    Private Sub CEPlan1_SetMapSettingINT(ByVal iSetWhat As Integer, ByVal vSetTo As Object)
        CEPlan1.Invoke("SetMapSetting", InvokeFlags.cfMethod, iSetWhat, vSetTo)
    End Sub
    Private Sub CEPlan1_SetMapSetting2(ByVal iSetWhat As Integer, ByVal vSetTo As Object)
        CEPlan1.Invoke("SetMapSetting2", InvokeFlags.cfMethod, iSetWhat, vSetTo)
    End Sub

    Private Sub CEPlan1_SetMapSetting2INT(ByVal iSetWhat As Integer, ByVal vSetTo As Object)
        CEPlan1.Invoke("SetMapSetting2", InvokeFlags.cfMethod, iSetWhat, vSetTo)
    End Sub
    ''' <summary>
    ''' Draws one line segment directly onto the map display. RedrawGhostPoly uses it for the trace
    ''' polygon.
    ''' </summary>
    Private Sub CEPlan1_dLineEx(ByVal x1 As Object, ByVal y1 As Object, ByVal x2 As Object, ByVal y2 As Object, ByVal vStyle As Object)
        CEPlan1.Invoke("dLineEx", InvokeFlags.cfMethod, x1, y1, x2, y2, vStyle)
    End Sub
    Private Function CEPlan1_jsCmd() As String
        CEPlan1_jsCmd = CEPlan1.Invoke("jsCmd", InvokeFlags.cfPropertyGet)
    End Function
    Private Sub CEPlan1_SetjsCmd(ByVal s As String)
        CEPlan1.Invoke("jsCmd", InvokeFlags.cfPropertyLet, s)
    End Sub
    Private Function CEPlan1_jsErr() As String
        CEPlan1_jsErr = ""

    End Function
    ''' <summary>
    ''' Converts the arguments to the types the control member takes: integer overlay, point number
    ''' and style; double coordinates and size; string code.
    ''' </summary>
    Private Sub CEPlan1_AddMapPoint(ByVal Vover, ByVal vPtNum, ByVal vEast, ByVal vNorth, ByVal vlevel, ByVal vCode, ByVal vStyle, ByVal vSize)
        CEPlan1.Invoke("AddMapPoint", InvokeFlags.cfMethod, CInt(Vover), CInt(vPtNum), CDbl(vEast), CDbl(vNorth), CDbl(vlevel), CStr(vCode), CInt(vStyle), CDbl(vSize))
    End Sub
    Private Sub CEPlan1_Redraw()
        CEPlan1.Invoke("Redraw", InvokeFlags.cfMethod)
    End Sub
    Private Sub CEPlan1_ZoomIn()
        CEPlan1.Invoke("ZoomIn", InvokeFlags.cfMethod)
    End Sub
    Private Sub CEPlan1_ZoomOut()
        CEPlan1.Invoke("ZoomOut", InvokeFlags.cfMethod)
    End Sub
    Private Sub CEPlan1_QuickImport(ByVal vStrOver, ByVal vStrCSV)
        CEPlan1.Invoke("QuickImport", InvokeFlags.cfMethod, CStr(vStrOver), CStr(vStrCSV))
    End Sub
    Private Sub CEPlan1_ReApplyStyles(ByVal vStrOver)
        CEPlan1.Invoke("ReApplyStyles", InvokeFlags.cfMethod, CStr(vStrOver))
    End Sub
    Private Sub CEPlan1_GetMapPointAdditional(ByVal Vover, ByVal vPtNum, ByVal vAttrib, ByVal vValue)
        ' Serves both reading and writing of point attributes. SetMapAttribute passes a value,
        ' while GetMapAttribute passes 0 and reads the answer from jsCmd. CInt converts the value,
        ' so only integers reach the control.
        CEPlan1.Invoke("GetMapPointAdditional", InvokeFlags.cfMethod, CInt(Vover), CInt(vPtNum), CInt(vAttrib), CInt(vValue))
    End Sub
    Private Sub CEPlan1_RemovePointNum(ByVal Vover, ByVal vPtNum)
        CEPlan1.Invoke("RemovePointNum", InvokeFlags.cfMethod, CInt(Vover), CInt(vPtNum))
    End Sub
    Private Sub CEPlan1_RemoveFeature(ByVal Vover, ByVal vFeat)
        CEPlan1.Invoke("RemovePointNum", InvokeFlags.cfMethod, CInt(Vover), CStr(vFeat))
    End Sub

    Private Sub CEPlan1_Refresh()
        CEPlan1.Invoke("Refresh", InvokeFlags.cfMethod)
    End Sub
    Private Function CEPlan1_GetMapSettingLong(ByVal iGet As Integer) As Integer
        CEPlan1_GetMapSettingLong = CEPlan1.Invoke("GetMapSettingLong", InvokeFlags.cfMethod, CInt(iGet))
    End Function
    Private Sub CEPlan1_dlgShowOvrManager()
        CEPlan1.Invoke("dlgShowOvrManager", InvokeFlags.cfMethod)
    End Sub
    ''' <summary>
    ''' The extra arguments are fixed starting values (-1 and four zeros); callers read the answer
    ''' from jsCmd instead. What the answer holds depends on the amount added to the overlay number,
    ''' as GetFullFeatureID, GetLINEARExtents and SetSelectedLINEAR show.
    ''' </summary>
    Private Sub CEPlan1_GetExtendedFeatInfo(ByVal Vover, ByVal vFeatID)
        Dim vgoto As Object
        Dim x1, x2, y1, y2 As Object
        vgoto = -1
        y1 = 0.0 : y2 = 0.0 : x1 = 0.0 : x2 = 0.0
        CEPlan1.Invoke("GetExtendedFeatInfo", InvokeFlags.cfMethod, CInt(Vover), CStr(vFeatID), vgoto, y1, x1, y2, x2)
    End Sub
    Private Sub CEPlan1_CloseFeature(ByVal vOver, ByVal vFeaturename)
        CEPlan1.Invoke("CloseFeature", InvokeFlags.cfMethod, CInt(vOver), CStr(vFeaturename))
    End Sub
    ''' <summary>
    ''' Selects at x,y with z fixed at 0. tpsSetSelected passes -999.999 for both to clear the
    ''' selection.
    ''' </summary>
    Private Sub CEPlan1_SetSelectedXY(ByVal x, ByVal y)
        CEPlan1.Invoke("SetSelectedXYZ", InvokeFlags.cfMethod, CDbl(x), CDbl(y), 0.0)
    End Sub
    Private Sub CEPlan1_ShowOverlayDlg()
        CEPlan1.Invoke("dlgShowOvrManager", InvokeFlags.cfMethod)
    End Sub
    ''' <summary>
    ''' One control member, AddTextFunc3, serves adding, updating and reading point text, chosen by
    ''' operation code: 1 adds, 8 updates, and 9 (in CEPlan1_ReadMapText) reads. The size is passed
    ''' negated, so 16 pixels becomes -16. On a host wider than 320 it is scaled to -24.
    ''' </summary>
    Private Sub CEPlan1_AddMapText(ByVal iOver As Integer, ByVal iPtNum As Integer, ByVal strText As String, ByVal bUpdate As Boolean, ByVal iColor As Integer, ByVal iPixHgt As Integer)
        Dim iOpCode As Integer = 1
        Dim dFonSiz As Double = -1 * iPixHgt
        If bUpdate Then
            iOpCode = 8
        End If
        If Me.Width > 320 Then 'Bit of stretch for the 640 x 480 03SR50+
            dFonSiz *= 1.5
        End If
        CEPlan1.Invoke("AddTextFunc3", InvokeFlags.cfMethod, CInt(iOver), CInt(iOpCode), CStr(strText), CDbl(0), CDbl(0), CDbl(0), CDbl(dFonSiz), CDbl(0), CInt(-3), CInt(iColor), CInt(0), CDbl(iPtNum))
    End Sub

    ''' <summary>
    ''' Reads the text attached to point iPtNum with operation code 9 and returns the jsCmd reply.
    ''' tpsGetPointAnnotation turns the #NOTFOUND# reply into an empty string.
    ''' </summary>
    Private Function CEPlan1_ReadMapText(ByVal iOver As Integer, ByVal iPtNum As Integer) As String
        Dim iOpCode As Integer = 9
        CEPlan1.Invoke("AddTextFunc3", InvokeFlags.cfMethod, CInt(iOver), CInt(iOpCode), "", CDbl(0), CDbl(0), CDbl(0), CDbl(1), CDbl(0), CInt(-3), CInt(1), CInt(0), CDbl(iPtNum))
        CEPlan1_ReadMapText = CEPlan1_jsCmd()
    End Function
    '<Enhancement include="GetSnapGRP">
    Private Function GetSnapedToGRP() As String
        ' Asks the control for the overlay that the last click snapped to. The path comes back in
        ' jsCmd and feeds GetMasterMapLayerName.
        CEPlan1_SetMapSetting2INT(GETSNAPGRP, 0)
        GetSnapedToGRP = CEPlan1_jsCmd()
    End Function

    ''' <summary>
    ''' Each of the four source menus stores its mode in giWMSmode, so later REFRESHGM requests
    ''' reuse it, then fetches at once with the current distance.
    ''' </summary>
    Private Sub mnuWMS_GetMapMasterMap_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuWMS_GetMapMasterMap.Click
        MsgBox("MM")
        giWMSmode = 1
        GoGetWMSmapping(giWMSmode, gdWMSIdealDist)

    End Sub

    Private Sub mnuWMS_GetMapAerial_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuWMS_GetMapAerial.Click
        giWMSmode = 2
        GoGetWMSmapping(giWMSmode, gdWMSIdealDist)
    End Sub

    Private Sub mnuWMS_GoogleHybrid_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuWMS_GoogleHybrid.Click
        giWMSmode = 3
        GoGetWMSmapping(giWMSmode, gdWMSIdealDist)
    End Sub

    Private Sub mnuWMS_GoogleStreetMap_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuWMS_GoogleStreetMap.Click
        giWMSmode = 4
        GoGetWMSmapping(giWMSmode, gdWMSIdealDist)
    End Sub

    Private Sub mnuWMSExtents_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuWMSExtents.Click
        ' Cancelling or clearing the box keeps the old distance. Text that Val cannot read sets it
        ' to 0.
        Dim strEntered As String = InputBox("Distance:", "Set Optimum Demand Extents", gdWMSIdealDist.ToString("0"))
        If strEntered = "" Then
            Exit Sub
        End If
        gdWMSIdealDist = Val(strEntered)
    End Sub

    Private Sub PictureBox1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        MsgBox("Clicked")
    End Sub

    ''' <summary>
    ''' Returns the text after an .ATP file's 'STYLE= marker up to the end of that line, with
    ''' ,0,1,1,1,0,0,999,-1 appended. That tail equals the last eight fields of the default entries
    ''' in tpsSetFeatureClassType, so the marker supplies type, style and colour: 'STYLE=P,16,255
    ''' gives P,16,255,0,1,1,1,0,0,999,-1. A missing file, a missing marker or a read error yields
    ''' an empty string.
    ''' </summary>
    Private Function GetATPembeddedStyle(ByVal sATP As String) As String
        Dim iPt As Integer
        Dim iEnd As Integer

        Dim sContent As String = ""
        If Not File.Exists(sATP) Then
            Return ""
        End If
        Try
            Dim oStrReader As StreamReader = New StreamReader(sATP)
            sContent = oStrReader.ReadToEnd()
            oStrReader.Close()
            iPt = sContent.IndexOf("'STYLE=")
            If iPt <= 0 Then
                Return ""
            End If
            ' Skips the seven characters of the marker itself.
            iPt += 7
            iEnd = sContent.IndexOf(vbCrLf, iPt)
            ' With no line break after the marker, the value runs to the end of the file.
            If iEnd <= 0 Then
                iEnd = sContent.Length
            End If
            GetATPembeddedStyle = sContent.Substring(iPt, iEnd - iPt)
            GetATPembeddedStyle &= ",0,1,1,1,0,0,999,-1"
        Catch
            GetATPembeddedStyle = ""
        End Try

    End Function

    ''' <summary>
    ''' Passes the rest of the style file's 'FONTLIST line to tpsSetFontList. The offset 10 skips
    ''' the nine marker characters plus one separator, so 'FONTLIST=Arial,Tahoma yields
    ''' Arial,Tahoma. If the marker is not found, or no line break follows it, the font list is left
    ''' unchanged.
    ''' </summary>
    Private Sub SetFontFromStyleFile(ByVal sStyleFile As String)
        Dim iPt As Integer
        Dim iEnd As Integer
        Dim sFonts As String
        Dim sContent As String = pocUtils.ReadCompleteFile(sStyleFile)
        If sContent = "" Then
            Exit Sub
        End If
        iPt = sContent.IndexOf("'FONTLIST")
        If iPt <= 0 Then
            Exit Sub
        End If
        iEnd = sContent.IndexOf(vbCrLf, iPt)
        If iEnd <= 0 Then
            Exit Sub
        End If
        sFonts = sContent.Substring(iPt + 10, iEnd - iPt - 10)
        tpsSetFontList(sFonts)
    End Sub
    ''' <summary>
    ''' Copies styles embedded in .ATP files under \my documents into the style file. An entry is
    ''' written only when the file has no line reading NAME=style exactly, where NAME is the
    ''' upper-cased name pocUtils.jfn returns for the .ATP file.
    ''' </summary>
    Private Sub ValidateStyleFile(ByVal sStyleFile As String)
        'Scan for ATP styles in My Documents

        Dim sStyleInATP As String
        Dim sStyleAsName As String
        Dim sDocsFolder As String = "\my documents"
        Dim sStyleFileContent As String
        Dim StylesList() As String = IO.Directory.GetFiles(sDocsFolder, "*.ATP")
        If StylesList.Length = 0 Then
            Exit Sub
        End If
        sStyleFileContent = pocUtils.ReadCompleteFile(sStyleFile)
        If sStyleFileContent = "" Then
            Exit Sub
        End If
        ' The leading line break lets the line-start search below also match the file's first
        ' line.
        sStyleFileContent = vbCrLf & sStyleFileContent
        For Each sFile As String In StylesList
            sStyleAsName = pocUtils.jfn(sFile)
            sStyleInATP = GetATPembeddedStyle(sFile)
            If sStyleInATP <> "" Then
                If sStyleFileContent.IndexOf(vbCrLf & sStyleAsName.ToUpper & "=" & sStyleInATP) < 0 Then
                    pocUtils.SetSetting(sStyleAsName, sStyleInATP, sStyleFile)
                End If
            End If
        Next


    End Sub

    ''' <summary>
    ''' Loads styles, symbols and overlays into the control and sets its drawing options; tpsInit
    ''' calls it before the first redraw. Order matters: fonts are set and, for owner 1, embedded
    ''' document styles are merged into STYLE.txt before REDEFSTYLES loads that file, so the merged
    ''' entries take effect in the same pass. Any exception stops the remaining steps and shows a
    ''' message box.
    ''' </summary>
    Private Sub setRedrawCeplan()
        Try
            Dim vO As Object
            If giOwner <> 0 Then
                CEPlan1_SetMapSetting(SETCOPYMSG, "")
            End If

            Dim n As Object = gstrReqPath & "\STYLE.txt"
            SetFontFromStyleFile(n)
            If giOwner = 1 Then
                ValidateStyleFile(n)
                tpsSetSelectStyling(RGB(0, 255, 255), True)
                CEPlan1_SetMapSetting2INT(DRAWPENINRED, 1)
            End If
            CEPlan1_SetMapSetting(REDEFSTYLES, n)
            n = gstrReqPath & "\SYMBOLS.WSF"
            CEPlan1_SetMapSetting(LOADVECTORLIB, n)

            vO = 0
            CEPlan1_SetMapSettingINT(REDEFOVERLAYS, vO)
            ' Redraw level is -2 in web-service mode and 1 otherwise. tpsConfigureAsWebService
            ' sends 99 when leaving web-service mode.
            If gbWebServer Then
                vO = -2
            Else
                vO = 1
            End If
            CEPlan1_SetMapSettingINT(SETREDRAW, vO)
            vO = 0
            CEPlan1_SetMapSettingINT(SETTEXTINSERTMARK, vO)

        Catch
            MsgBox("Redraw err")
        End Try
    End Sub
    ''' <summary>
    ''' Sizes the map control to the host less two pixels in each direction. Its position is not
    ''' changed.
    ''' </summary>
    Private Sub ucMapView_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        CEPlan1.Width = Me.Width - 2
        CEPlan1.Height = Me.Height - 2
    End Sub
    ''' <summary>
    ''' Converts map x,y to latitude and longitude through the host. It raises MapProgress with
    ''' REQXY2LL,x,y and relies on a handler filling tps_strLatLng before RaiseEvent returns, since
    ''' events run synchronously. With no answer it shows a message, sets lat 53 and lng -2.5 and
    ''' returns False, which makes GoGetWMSmapping abandon the request.
    ''' </summary>
    Private Function doXYtoLL(ByVal x As Double, ByVal y As Double, ByRef dlat As Double, ByRef dlng As Double) As Boolean
        Dim s As String
        Dim bRet As Boolean = False
        s = "REQXY2LL," & pocUtils.fn(x) & "," & pocUtils.fn(y)
        tps_strLatLng = ""
        RaiseEvent MapProgress(s)

        If tps_strLatLng <> "" Then
            dlat = pocUtils.nef(0, tps_strLatLng)
            dlng = pocUtils.nef(1, tps_strLatLng)
            bRet = True
        Else
            MsgBox("No LatLng")
            dlat = 53
            dlng = -2.5
            bRet = False
        End If


        doXYtoLL = bRet
    End Function
    ''' <summary>
    ''' Computes the ground width of a static map at zoom level iLev. A base of cos(lat) × 0.29858 ×
    ''' 640 is doubled once for each level from iLev to 18. At the equator the base is about 191.1:
    ''' level 19 runs no loop and keeps 191.1, level 18 gives 382.2, and level 17 gives 764.4.
    ''' Higher latitudes shrink every width by the cosine.
    ''' </summary>
    Private Function GetGoogleLevelExtent(ByVal dlat As Double, ByVal iLev As Integer) As Double
        Dim dAtLev18 As Double
        Dim d As Double
        dAtLev18 = (Math.Cos(dlat / RADIAN) * 0.29858 * 640)
        d = dAtLev18
        For i As Integer = iLev To 18
            d *= 2
        Next
        GetGoogleLevelExtent = d
    End Function
    ''' <summary>
    ''' Shows strMsg in the message panel, or hides the panel for an empty string. Setting
    ''' giMessageOn to 3 makes the third following tpsSetGPS call clear the panel again.
    ''' </summary>
    Private Sub ShowMessage(ByVal strMsg As String)
        lblMsg.Text = strMsg
        If strMsg <> "" Then
            panelMsg.Visible = True
        Else
            panelMsg.Visible = False
        End If
        pocUtils.PauseForSecs(0.1)
        giMessageOn = 3
    End Sub

    ''' <summary>
    ''' Width of the current view in map units, taken from the x extents.
    ''' </summary>
    Private Function GetMapDistAcrossScreen() As Double
        Dim x1, y1, x2, y2 As Double
        tpsGetMapExtents(x1, y1, x2, y2)
        Return (x2 - x1)
    End Function
    ''' <summary>
    ''' Returns the path of the loaded overlay whose upper-cased path contains sOverName &amp; .GRP,
    ''' or an empty string. Pass the name in upper case. The match must start after position 0, as
    ''' it does inside a full path. DEMAND.GRP does not match DEMAND2.GRP, because the 2 sits before
    ''' the dot. If several overlays match, the last index wins.
    ''' </summary>
    Private Function FindDemandOverlay(ByVal sOverName As String) As String
        Dim iOvers As Integer
        Dim sOverlay As String
        Dim i As Integer
        FindDemandOverlay = ""
        iOvers = CEPlan1_GetMapSettingLong(GETOVERCOUNT)
        For i = 0 To iOvers - 1
            sOverlay = GetOverlayAtIndex(i)
            If sOverlay.ToUpper.IndexOf(sOverName & ".GRP") > 0 Then
                FindDemandOverlay = sOverlay
            End If
        Next
    End Function

    ''' <summary>
    ''' Downloads sUrl into strTarget through a temp file. Only the part before any ? is logged to
    ''' gReq.txt, so query parameters such as the login and password added in GoGetWMSmapping stay
    ''' out of the log. Old temp and target files are deleted first. The response is gathered in
    ''' memory, written to temp.tmp and then moved to strTarget. Download errors are swallowed; True
    ''' means temp.tmp existed and was moved.
    ''' </summary>
    Function getWebFile(ByVal sUrl As String, ByVal strTarget As String) As Boolean

        Dim strReq As String = sUrl
        Dim dataStream As Stream
        Dim strTemp As String
        getWebFile = False
        Dim sLogUrl As String = sUrl
        If sLogUrl IsNot Nothing AndAlso sLogUrl.IndexOf("?") >= 0 Then
            sLogUrl = sLogUrl.Substring(0, sLogUrl.IndexOf("?"))
        End If
        pocUtils.WriteSingleLineFile(gstrTemp & "\gReq.txt", sLogUrl, False)

        Dim webreq As WebRequest = WebRequest.Create(strReq)
        strTemp = gstrTemp & "\temp.tmp"
        pocUtils.pbFileKill(strTemp)
        pocUtils.pbFileKill(strTarget)
        Dim webresponse As WebResponse = Nothing
        Try
            webresponse = webreq.GetResponse()
            dataStream = webresponse.GetResponseStream()

            Dim mstream As New MemoryStream

            ' Reads up to 1025 bytes per pass, since the array bound is 1024, until Read returns
            ' 0.
            Dim buffer(1024) As Byte
            Dim ret As Integer = 0
            Do
                ret = dataStream.Read(buffer, 0, buffer.Length)
                mstream.Write(buffer, 0, ret)

            Loop Until ret <= 0

            dataStream.Close()
            webresponse.Close()

            mstream.Position = 0

            ' Copies the gathered bytes into one array of exactly the downloaded length before
            ' writing the file.
            Dim buf(CInt(mstream.Length) - 1) As Byte

            mstream.Read(buf, 0, mstream.Length)
            Dim fstream As New FileStream(strTemp, FileMode.Create, FileAccess.Write)

            fstream.Write(buf, 0, buf.Length)
            fstream.Close()
            mstream.Close()

        Catch
        Finally
            If webresponse IsNot Nothing Then webresponse.Close()
        End Try

        If File.Exists(strTemp) Then
            System.IO.File.Move(strTemp, strTarget)
            getWebFile = True
        End If

    End Function

    ''' <summary>
    ''' Fetches a background image for the map centre into the DEMAND overlay's folder and writes a
    ''' .SFC file describing it. If no DEMAND overlay is loaded, nothing happens. Modes 1 and 2
    ''' request by map coordinates; modes 3 and 4 request a static map by latitude and longitude
    ''' from doXYtoLL. GPS updates are dropped for up to 60 seconds during the request and for 3
    ''' seconds after it. The overlays are then redefined.
    ''' </summary>
    Private Sub GoGetWMSmapping(ByVal iWMSmode As Integer, ByVal dWMSIdealDist As Double)
        Dim iLev As Integer
        Dim dlat As Double
        Dim dlng As Double
        Dim sLogin As String = "YOUR_GETMAPPING_LOGIN"
        Dim sPwd As String = "YOUR_GETMAPPING_PASSWORD"
        Dim dWMSidealWidth As Double = 0.0
        Dim sDemand1, sDemand2 As String
        Dim sTarget As String
        Dim bCopied As Boolean = False

        Dim vSet As Object
        Dim dX, dY As Double
        tpsGetMapCentre(dX, dY)

        sDemand1 = FindDemandOverlay("DEMAND")
        If sDemand1 = "" Then
            Return
        End If
        sDemand2 = FindDemandOverlay("DEMAND2")

        ' Mode 0 means no source was chosen. It falls back to mode 3, and to the DEMAND overlay
        ' when there is no DEMAND2.
        If iWMSmode = 0 Then
            If sDemand2 = "" Then
                sDemand2 = sDemand1
            End If
            iWMSmode = 3
        End If

        ' When the view is more than twice the ideal width, a coarser street map is fetched into
        ' DEMAND2 instead. Example: ideal 100 and a view 500 wide give ideal 300 (0.6 × 500) and
        ' mode 4.
        If sDemand2 <> "" Then 'Already got some...
            Dim dAcross As Double = GetMapDistAcrossScreen()
            If dAcross > dWMSIdealDist * 2 Then
                dWMSIdealDist = dAcross * 0.6
                iWMSmode = 4
                sDemand1 = sDemand2
            End If
        End If

        ' The image takes the DEMAND overlay's name with a .jpg extension, in that overlay's
        ' folder. Any old copy is deleted before the request.
        sTarget = pocUtils.jdn(sDemand1) & "\" & pocUtils.jfn(sDemand1) & ".jpg"

        ShowMessage("Communicating..")
        gdtTurnGPSOn = Now.AddSeconds(60)
        gbGPSoff = True

        pocUtils.pbFileKill(sTarget)

        Select Case iWMSmode
            Case 1
                ' The box side starts at 100 and doubles until it reaches the ideal distance, so
                ' ideal 300 gives 400. The box is centred on the integer parts of the map centre.
                dWMSidealWidth = 100.0 '1/2 of final to be safe
                Do While dWMSidealWidth < dWMSIdealDist
                    dWMSidealWidth *= 2
                Loop

                bCopied = getWebFile(WebMapServer("http://getmapping.com") & "//IeDirectImage/getmappingwms.aspx?login=" & sLogin & "&password=" & sPwd & "&country=os&VERSION=1.1.1&SERVICE=WMS&REQUEST=GetMap&STYLES=&FORMAT=image/jpg&SRS=EPSG:27700&LAYERS=osmastermaptoponew&BBOX=" & Int(dX) - dWMSidealWidth / 2 & "," & Int(dY) - dWMSidealWidth / 2 & "," & Int(dX) + dWMSidealWidth / 2 & "," & Int(dY) + dWMSidealWidth / 2 & "&WIDTH=800&HEIGHT=800", sTarget)
            Case 2
                bCopied = getWebFile(WebMapServer("http://getmapping.com") & "//centredimage.asp?login=" & sLogin & "&password=" & sPwd & "&dataset=MillenniumMap&CentreX=" & Int(dX) & "&CentreY=" & Int(dY) & "&Width=800&Height=800&Level=0", sTarget)
                ' Mode 2 requests a centred image and records a fixed width of 200 for the .SFC
                ' file.
                dWMSidealWidth = 200
            Case 3
                If doXYtoLL(dX, dY, dlat, dlng) = False Then Exit Sub

                ' Starts at level 19 and steps out one level, doubling the width, while the width
                ' is below the ideal distance; GetGoogleLevelExtent shows the numbers. Mode 4 does
                ' the same from level 17.
                iLev = 19
                dWMSidealWidth = GetGoogleLevelExtent(dlat, iLev)
                Do While dWMSidealWidth < dWMSIdealDist
                    dWMSidealWidth *= 2 : iLev -= 1
                Loop

                bCopied = getWebFile(WebMapServer("http://maps.google.com") & "/staticmap?size=640x640&center=" & dlat.ToString("0.000000") & "," & dlng.ToString("0.000000") & "&maptype=hybrid&format=jpg-baseline&zoom=" & iLev & "&key=YOUR_GOOGLE_MAPS_KEY", sTarget)
            Case 4
                If doXYtoLL(dX, dY, dlat, dlng) = False Then Exit Sub

                iLev = 17
                dWMSidealWidth = GetGoogleLevelExtent(dlat, iLev)
                Do While dWMSidealWidth < dWMSIdealDist
                    dWMSidealWidth *= 2 : iLev -= 1
                Loop

                bCopied = getWebFile(WebMapServer("http://maps.google.com") & "/staticmap?size=640x640&center=" & dlat.ToString("0.000000") & "," & dlng.ToString("0.000000") & "&maptype=mobile&format=jpg-baseline&zoom=" & iLev & "&key=YOUR_GOOGLE_MAPS_KEY", sTarget)
        End Select

        pocUtils.PauseForSecs(1.0)
        gdtTurnGPSOn = Now.AddSeconds(3)

        ' A failed request shows a message but the target file is still checked. An empty or
        ' missing image is removed and nothing more is done.
        If bCopied = False Then
            ShowMessage("Request Failed")
        End If
        If pocUtils.pbfilelen(sTarget) <= 0 Then
            pocUtils.pbFileKill(sTarget)
            Exit Sub
        End If
        ShowMessage("SUCCESS")

        ' The .SFC file beside the overlay records the centre x, centre y and ground width used
        ' for the request, for example 1000,2000,400.
        Dim sWorldFile As String = pocUtils.extChange(sDemand1, "SFC")

        pocUtils.WriteSingleLineFile(sWorldFile, pocUtils.fn(dX) & "," & pocUtils.fn(dY) & "," & pocUtils.fn(dWMSidealWidth), False)


        pocUtils.pbFileKill(pocUtils.jdn(sTarget) & "\single-0.jpg") 'Google artifact

        ' Sends REDEFOVERLAYS twice: -96, the value tpsReloadfromJOB also sends, then 0, the value
        ' setRedrawCeplan sends.
        vSet = -96
        CEPlan1_SetMapSettingINT(REDEFOVERLAYS, vSet)
        vSet = 0
        CEPlan1_SetMapSettingINT(REDEFOVERLAYS, vSet)
    End Sub

    ''' <summary>
    ''' Menu text for each source mode. Unknown modes give an empty string.
    ''' </summary>
    Private Function DemandSourceDesc(ByVal iWMSmode As Integer) As String
        Select Case iWMSmode
            Case 0
                DemandSourceDesc = "No Source"
            Case 1
                DemandSourceDesc = "GetMapping MasterMap"
            Case 2
                DemandSourceDesc = "GetMapping Aerial"
            Case 3
                DemandSourceDesc = "Google Hybrid"
            Case 4
                DemandSourceDesc = "Google StreepMap"
            Case Else
                DemandSourceDesc = ""
        End Select
    End Function
    ''' <summary>
    ''' Runs on the REFRESHGM progress message. With the built-in demand menu enabled, the user is
    ''' asked first: Yes fetches, No shows the demand menu with the distance item relabelled, and
    ''' Cancel does nothing. Otherwise it fetches straight away with the stored mode and distance.
    ''' </summary>
    Private Sub RefreshDemandMapping()
        If gbIntrinsicDemandMenu Then
            Dim vAns As MsgBoxResult = MsgBox("Demand '" & DemandSourceDesc(giWMSmode) & "' at " & gdWMSIdealDist.ToString("0") & "m  Now?", MsgBoxStyle.YesNoCancel)
            If vAns = MsgBoxResult.Cancel Then
            ElseIf vAns = MsgBoxResult.Yes Then
                GoGetWMSmapping(giWMSmode, gdWMSIdealDist)
            ElseIf vAns = MsgBoxResult.No Then
                mnuWMSExtents.Text = "Demand Extents:" & gdWMSIdealDist.ToString("0") & "m"
                menuDemand.Show(Me, New Point(10, 10))
            End If
        Else
            GoGetWMSmapping(giWMSmode, gdWMSIdealDist)
        End If
    End Sub

    '   <enhancement - custom version of map host 210109>
    ' Add GPSOFF/ON.... to existing ghost functions
    Private Sub RedrawGhostPoly()
        ' Draws the trace polygon as line segments between consecutive nodes. A closing edge from
        ' the last node to the first is added when closing is on and there are more than two
        ' nodes. Fixed style numbers are used unless a trace style was set; then the open edges
        ' use the negated style number and the closing edge uses 711.
        Dim vStyle As Object
        Dim x1, x2, y1, y2 As Object
        For i As Integer = 1 To giGhostNodeCnt - 1
            x1 = giGhostNodes(i - 1).x
            y1 = giGhostNodes(i - 1).y
            x2 = giGhostNodes(i).x
            y2 = giGhostNodes(i).y

            If giTraceStyle = -1 Then
                vStyle = 231
            Else
                vStyle = -giTraceStyle
            End If

            CEPlan1_dLineEx(x1, y1, x2, y2, vStyle)
        Next
        If gbGhostClose And giGhostNodeCnt > 2 Then
            x1 = giGhostNodes(giGhostNodeCnt - 1).x
            y1 = giGhostNodes(giGhostNodeCnt - 1).y
            x2 = giGhostNodes(0).x
            y2 = giGhostNodes(0).y
            If giTraceStyle = -1 Then
                vStyle = 211
            Else
                vStyle = 711
            End If
            CEPlan1_dLineEx(x1, y1, x2, y2, vStyle)
        End If

    End Sub
    ''' <summary>
    ''' Returns the attribute names and values of layer iLayNum from the .LAY file beside sGRP. The
    ''' first line is a header starting with *** whose field 1 is the record length. Record n starts
    ''' at length × n + header length + 2, the 2 covering the header's line break. With header
    ''' ***,40,LAYER,THEME, (19 characters), record 3 starts at 120 + 19 + 2 = 141. Header field 2+i
    ''' is paired with record field i, giving LAYER:a,THEME:b.
    ''' </summary>
    Private Function GetMasterMapLayerName(ByVal sGRP As String, ByVal iLayNum As Long) As String
        Dim iC As Integer
        Dim strContent As String
        Dim sLayName As String
        Dim iLayNameLen As Long
        Dim lStartLayName As Long
        Dim bytA() As Byte
        GetMasterMapLayerName = ""
        sGRP = pocUtils.extChange(sGRP, "LAY")
        If Not File.Exists(sGRP) Then Return ""
        Dim sr As StreamReader = New StreamReader(sGRP)
        sLayName = sr.ReadLine
        If sLayName.StartsWith("***") Then
            Dim iLetLen As Long
            iLetLen = pocUtils.nef(1, sLayName)
            iLayNameLen = sLayName.Length
            lStartLayName = iLetLen * iLayNum + iLayNameLen + 2
            sr.BaseStream.Seek(lStartLayName, SeekOrigin.Begin)
            ' Bytes are turned into characters one at a time with Chr, so the record is read as
            ' single-byte text.
            ReDim bytA(iLayNameLen)
            sr.BaseStream.Read(bytA, 0, iLayNameLen)
            strContent = ""
            For iC = 0 To iLayNameLen - 1
                strContent &= Chr(bytA(iC))
            Next

            GetMasterMapLayerName = ""
            For iC = 0 To pocUtils.GetCharCount(sLayName, ",") - 3
                GetMasterMapLayerName &= pocUtils.ef(2 + iC, sLayName, ",") & ":" & Trim(pocUtils.ef(iC, strContent, ",")) & ","
            Next
            If GetMasterMapLayerName.Length > 0 Then
                GetMasterMapLayerName = GetMasterMapLayerName.Remove(GetMasterMapLayerName.Length - 1, 1)
            End If
        End If
        sr.Close()
        sr = Nothing

    End Function

    ''' <summary>
    ''' Processes a click from the control, then raises MapClickSet. A non-empty mult.mrk in the
    ''' working folder marks a multi-selection. A code starting MM/ whose field 3 is 255 is a
    ''' background layer hit: the number after MM/ is the layer, looked up in the snapped-to
    ''' overlay. A code such as FENCE(7) carries linear id 7, because replacing both brackets with
    ''' commas gives FENCE,7, and field 1 is 7. Without a bracket the id stays -1.
    ''' </summary>
    Private Sub handleMyClick2Event(ByVal iPtID As Integer, ByVal x As Double, ByVal y As Double, ByVal strCode As String, ByVal iOver As Integer)
        Dim bIsMultiPoint As Boolean = False
        Dim iLinearID As Integer = -1
        gstrLastBackgroundData = ""

        If pocUtils.pbfilelen(gstrTemp & "\mult.mrk") > 0 Then
            bIsMultiPoint = True
        End If

        If strCode.StartsWith("MM/") And pocUtils.ef(3, strCode, ",") = "255" Then
            'Get MasterMap layer here
            Dim lLayNum As Long
            lLayNum = pocUtils.nef(0, strCode.Substring(3))
            gstrLastBackgroundData = GetMasterMapLayerName(GetSnapedToGRP, lLayNum)
        End If
        If strCode.IndexOf("(") > -1 Then
            iLinearID = pocUtils.nef(1, strCode.Replace("(", ",").Replace(")", ","))
        End If

        ' The trace polygon is repainted before the host is told of the click.
        If giGhostNodeCnt > 0 Then RedrawGhostPoly()
        RaiseEvent MapClickSet(iPtID, x, y, iOver, strCode, bIsMultiPoint, iLinearID)
    End Sub

    ''' <summary>
    ''' Handles progress messages from the control. REFRESHGM, SYSMENU, GPSMENU, TEMPDIR and
    ''' GESTURE1 are acted on here; all others go straight to MapProgress. SYSMENU reaches the host
    ''' only when the built-in menu is off. GPSMENU always reaches it after centring is toggled.
    ''' TEMPDIR and GESTURE1 never do.
    ''' </summary>
    Private Sub handleMyProgress(ByVal strMsg As String)
        If strMsg = "REFRESHGM" Then
            RefreshDemandMapping()
            Exit Sub
        ElseIf strMsg = "SYSMENU" Then 'Means show menu....
            If tps_bInternalSystemMenu Then
                tpsShowOverlayDef()
            Else
                RaiseEvent MapProgress(strMsg) 'Alternative menu system
            End If
            Exit Sub
        ElseIf strMsg = "GPSMENU" Then 'Means show menu....
            ' Switching centring on arms a one-off zoom to the next fix. The following
            ' tpsSetGPS(0,0) sends the mark with the new flag, and its 0,0 does not use up the
            ' zoom, which needs x or y above 1.
            tps_bCentreOnGPS = Not tps_bCentreOnGPS
            If tps_bCentreOnGPS Then gbZoomOnNextGPS = True
            tpsSetGPS(0, 0)
            RaiseEvent MapProgress(strMsg) 'Alternative menu system

            Exit Sub
        ElseIf strMsg.StartsWith("TEMPDIR") Then
            ' The folder name starts after TEMPDIR and one separator character. Backslashes are
            ' trimmed from both ends.
            gstrTemp = strMsg.Substring(8)
            gstrTemp = gstrTemp.Trim("\"c)
            Exit Sub

        ElseIf strMsg.StartsWith("GESTURE1") Then
            Exit Sub
        End If
        RaiseEvent MapProgress(strMsg)
    End Sub
    ''' <summary>
    ''' After each control redraw the trace polygon is drawn again, then RedrawComplete is raised.
    ''' </summary>
    Private Sub handleMyRedrawComplete()
        If giGhostNodeCnt > 0 Then
            RedrawGhostPoly()
        End If
        RaiseEvent RedrawComplete()
    End Sub

    ''' <summary>
    ''' Returns the number it was given, not one assigned by the control. Callers that pass 0 or
    ''' less read the assigned number from jsCmd.
    ''' </summary>
    Private Function AddNewPoint(ByVal iOver As Integer, ByVal iPtnum As Integer, ByVal x As Double, ByVal y As Double, ByVal z As Double, ByVal strCode As String, ByVal iStyle As Integer) As Long
        CEPlan1_AddMapPoint(iOver, iPtnum, CDbl(x), CDbl(y), CDbl(z), strCode, iStyle, 0.0)
        AddNewPoint = iPtnum
    End Function

    ''' <summary>
    ''' Call only after the required-files folder and licence key are set, since setRedrawCeplan
    ''' reads both.
    ''' </summary>
    Public Sub tpsInit()
        setRedrawCeplan()
        tpsRedraw()
    End Sub
    ''' <summary>
    ''' Each recognised key sets a fixed owner number in giOwner. An unrecognised key leaves the
    ''' current value, 0 by default. The owner number only takes effect when tpsInit later runs
    ''' setRedrawCeplan.
    ''' </summary>
    Public Sub tpsSetLicenceKey(ByVal sKey As String)
        Dim dtNow As DateTime = Now
        If sKey = "LICENCE_KEY_OWNER_1" Then
            giOwner = 1
            Exit Sub
        End If
        If sKey = "LICENCE_KEY_OWNER_2" Then
            giOwner = 2
            Exit Sub
        End If
        If sKey = "LICENCE_KEY_OWNER_3" Then
            If dtNow.Year = 2010 Then
                giOwner = 3
            End If
            Exit Sub
        End If
        If sKey = "LICENCE_KEY_OWNER_4" Then
            giOwner = 4
            Exit Sub
        End If
    End Sub
    ''' <summary>
    ''' Leaving web-service mode sends redraw level 99 to the control before the flag is cleared.
    ''' </summary>
    Public Sub tpsConfigureAsWebService(ByVal bWebService As Boolean)
        If gbWebServer And Not bWebService Then
            Dim vSet As Object = 99
            CEPlan1_SetMapSettingINT(SETREDRAW, vSet)
        End If
        gbWebServer = bWebService
    End Sub
    Public Sub tpsRedraw()
        If gbWebServer Then
            Exit Sub
        End If
        CEPlan1_Redraw()
    End Sub
    Public Sub tpsZoomIn()
        CEPlan1_ZoomIn()
    End Sub
    Public Sub tpsZoomOut()
        CEPlan1_ZoomOut()
    End Sub
    ''' <summary>
    ''' Sends redraw level 1 or 0. Ignored in web-service mode.
    ''' </summary>
    Public Sub tpsSetRedraw(ByVal bOn As Boolean)
        If gbWebServer Then
            Exit Sub
        End If
        Dim vSet As Object
        If bOn Then
            vSet = 1
        Else
            vSet = 0
        End If
        CEPlan1_SetMapSettingINT(SETREDRAW, vSet)
    End Sub
    Public Sub tpsZoomToOverlay(ByVal iOver As Integer)
        Dim vSet As Object = iOver
        CEPlan1_SetMapSettingINT(ZOOMOVER, vSet)
    End Sub
    ''' <summary>
    ''' A negative dScale only moves the centre; otherwise the view becomes a square dScale wide, as
    ''' tpsSetMapCentre builds it.
    ''' </summary>
    Public Sub tpsZoomToXY(ByVal x As Double, ByVal y As Double, Optional ByVal dScale As Double = -1)
        tpsSetMapCentre(x, y, dScale)
    End Sub
    ''' <summary>
    ''' Adding 3000 to the overlay asks GetExtendedFeatInfo for the feature's extents, which
    ''' tpsZoomToID hands to ZoomOverXYXY.
    ''' </summary>
    Private Function GetLINEARExtents(ByVal iOver As Integer, ByVal iFeatureID As Integer) As String
        CEPlan1_GetExtendedFeatInfo(iOver + 3000, iFeatureID)
        GetLINEARExtents = CEPlan1_jsCmd()
    End Function
    ''' <summary>
    ''' Adding 1000 to the overlay asks for the feature's extended record. Field 6 of the reply is
    ''' taken as its full id; with no reply the result is an empty string.
    ''' </summary>
    Private Function GetFullFeatureID(ByVal iOver As Integer, ByVal iFeatureID As Integer) As String
        Dim s As String
        CEPlan1_GetExtendedFeatInfo(iOver + SETOVERLAYSTATUS, iFeatureID)
        s = CEPlan1_jsCmd()
        If s = "" Then
            Return ""
        End If
        Return pocUtils.ef(6, s, ",")

    End Function
    ''' <summary>
    ''' A full id has a bracket after its class name, as in FENCE(7). A bare number is completed
    ''' through GetFullFeatureID. If that gives nothing, the input comes back unchanged.
    ''' </summary>
    Private Function EnsureGotFullFeatureID(ByVal iOver As Integer, ByVal sID As String) As String
        If sID.IndexOf("(") > 0 Then
            Return sID
        End If

        Dim s As String = GetFullFeatureID(iOver, Val(sID))
        If Trim(s) = "" Then
            s = sID
        End If
        Return s
    End Function

    ''' <summary>
    ''' Selects linear feature iFeatureID through GetExtendedFeatInfo. When zooming it adds 4000 to
    ''' the overlay and zooms to the reply with ZoomOverXYXY. Otherwise it adds 2000 and refreshes.
    ''' An empty reply returns False.
    ''' </summary>
    Private Function SetSelectedLINEAR(ByVal iOver As String, ByVal iFeatureID As Integer, ByVal dMinZoom As Double) As Boolean
        Dim s As String
        SetSelectedLINEAR = False
        If dMinZoom > 0 Then
            CEPlan1_GetExtendedFeatInfo(CDbl(iOver) + 4000, iFeatureID)
        Else
            CEPlan1_GetExtendedFeatInfo(CDbl(iOver) + 2000, iFeatureID)
        End If
        If CEPlan1_jsErr() <> "" Then
            Exit Function
        End If
        s = CEPlan1_jsCmd()
        If s = "" Then
            Exit Function
        End If
        If dMinZoom > 0 Then
            ZoomOverXYXY(s, dMinZoom)
        Else
            CEPlan1_Refresh()
        End If
        SetSelectedLINEAR = True
    End Function
    ''' <summary>
    ''' Selects a point through attribute -24, whose reply starts with x,y. A positive dMinZoom then
    ''' centres on the point with that view width; otherwise the map is only refreshed.
    ''' </summary>
    Private Function SetSelectedPOINT(ByVal iOver As String, ByVal iPtID As Integer, ByVal dMinZoom As Double) As Boolean
        Dim s As String
        SetSelectedPOINT = False
        GetMapAttribute(CInt(iOver), iPtID, -24)

        If CEPlan1_jsErr() <> "" Then
            Exit Function
        End If
        s = CEPlan1_jsCmd()
        If s = "" Then
            Exit Function
        End If
        If dMinZoom > 0 Then
            tpsSetMapCentre(pocUtils.nef(0, s), pocUtils.nef(1, s), dMinZoom)
        Else
            CEPlan1_Refresh()
        End If
        SetSelectedPOINT = True
    End Function

    ''' <summary>
    ''' Zooms to a box given as x1,y1,x2,y2 text. The view is centred on the box and sized to its
    ''' larger side plus 10 percent, never below dScale. Example: 0,0,200,100 with dScale 50 gives
    ''' larger side 200, times 1.1 is 220, centred at 100,50. A negative dScale sets no lower limit.
    ''' </summary>
    Private Sub ZoomOverXYXY(ByVal strXYXY As String, ByVal dScale As Double)
        Dim dx As Double
        Dim dy As Double
        Dim centre As pt3d

        dx = pocUtils.nef(2, strXYXY) - pocUtils.nef(0, strXYXY)
        dy = pocUtils.nef(3, strXYXY) - pocUtils.nef(1, strXYXY)

        centre.x = (pocUtils.nef(2, strXYXY) + pocUtils.nef(0, strXYXY)) / 2
        centre.y = (pocUtils.nef(3, strXYXY) + pocUtils.nef(1, strXYXY)) / 2

        If dy > dx Then dx = dy
        dx *= 1.1
        If dx < dScale Then dx = dScale
        tpsSetMapCentre(centre.x, centre.y, dx)
    End Sub
    ''' <summary>
    ''' Centres on a point through attribute -21, whose first two fields are x,y, or zooms over a
    ''' linear feature's extents. Returns False when the control gives no answer.
    ''' </summary>
    Public Function tpsZoomToID(ByVal iOver As Integer, ByVal bIsLinear As Boolean, ByVal iPtID As Integer, Optional ByVal dMinScale As Double = -1) As Boolean
        Dim s As String
        tpsZoomToID = False
        If bIsLinear = False Then
            s = GetMapAttribute(iOver, iPtID, -21)
            If s = "" Then
                Exit Function
            End If
            tpsSetMapCentre(pocUtils.nef(0, s), pocUtils.nef(1, s), dMinScale)

        Else
            Dim sExt As String
            sExt = GetLINEARExtents(iOver, iPtID)
            If sExt = "" Then Exit Function
            ZoomOverXYXY(sExt, dMinScale)
        End If
        tpsZoomToID = True
    End Function
    ''' <summary>
    ''' A negative d sets only the centre, sent as x,y with three decimals. Otherwise a square box
    ''' of side d is sent as *,x1,y1,x2,y2 through the extents code. Example: x=1000, y=2000, d=100
    ''' sends *,950.000,1950.000,1050.000,2050.000.
    ''' </summary>
    Public Sub tpsSetMapCentre(ByVal x As Double, ByVal y As Double, Optional ByVal d As Double = -1)
        Dim vSet As Object
        If d < 0 Then
            vSet = x.ToString("0.000") & "," & y.ToString("0.000")
            CEPlan1_SetMapSetting(SETMAPCENTRE, vSet)
        Else
            Dim x1, x2, y1, y2 As Double
            x1 = x - d / 2
            x2 = x + d / 2
            y1 = y - d / 2
            y2 = y + d / 2
            vSet = "*," & x1.ToString("0.000") & "," & y1.ToString("0.000") & "," & x2.ToString("0.000") & "," & y2.ToString("0.000")
            CEPlan1_SetMapSetting(GETEXTENTS, vSet)
        End If
    End Sub
    ''' <summary>
    ''' Called with each GPS position. It counts down the message panel first, so that runs even
    ''' during a GPS pause. It then drops the position while the pause set by GoGetWMSmapping lasts,
    ''' ends the pause once its time has passed, performs any pending zoom, and draws the mark. The
    ''' suffix is GPS with centring on and gps with it off.
    ''' </summary>
    Public Sub tpsSetGPS(ByVal x As Double, ByVal y As Double)
        Dim s As Object

        If giMessageOn > 0 Then
            giMessageOn -= 1
            If giMessageOn = 0 Then
                ShowMessage("")
            End If
        End If
        If gbGPSoff Then
            If gdtTurnGPSOn.Subtract(Now).TotalSeconds < 0 Then
                gbGPSoff = False

            Else
                Exit Sub
            End If
        End If
        s = x.ToString("0.000") & "," & y.ToString("0.000")
        If gbZoomOnNextGPS Then
            ' Positions with both x and y at 1 or less, such as the 0,0 sent from
            ' handleMyProgress, do not use up the pending zoom.
            If x > 1 Or y > 1 Then
                gbZoomOnNextGPS = False
                tpsZoomToXY(x, y)
            End If

        End If
        If tps_bCentreOnGPS Then
            s &= ",GPS"
        Else
            s &= ",gps"
        End If

        CEPlan1_SetMapSetting(DRAWHILITEMARK, s)
    End Sub
    ''' <summary>
    ''' The padded string is only the request's value argument. The centre comes back in jsCmd as
    ''' x,y.
    ''' </summary>
    Public Sub tpsGetMapCentre(ByRef x As Double, ByRef y As Double)


        Dim s As Object
        Dim sRet As String
        s = "XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX"
        CEPlan1_SetMapSetting(GETMAPCENTRE, s)
        sRet = CEPlan1_jsCmd()
        x = CDbl(pocUtils.ef(0, sRet, ","))
        y = CDbl(pocUtils.ef(1, sRet, ","))

    End Sub

    ''' <summary>
    ''' The reply fields are taken in the order x1, y2, x2, y1: field 1 goes to y2 and field 3 goes
    ''' to y1.
    ''' </summary>
    Public Sub tpsGetMapExtents(ByRef x1 As Double, ByRef y1 As Double, ByRef x2 As Double, ByRef y2 As Double)
        Dim s As Object
        Dim sRet As String
        s = "XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX"
        CEPlan1_SetMapSetting(GETEXTENTS, s)
        sRet = CEPlan1_jsCmd()
        x1 = CDbl(pocUtils.ef(0, sRet, ","))
        y1 = CDbl(pocUtils.ef(3, sRet, ","))
        x2 = CDbl(pocUtils.ef(2, sRet, ","))
        y2 = CDbl(pocUtils.ef(1, sRet, ","))

    End Sub
    ''' <summary>
    ''' Fills overlay slot iOverNum with the value path,min view,max view,snap flag, for example
    ''' \data\a.JOB,0,5000,1. The overlay count is raised to cover the slot but never lowered (count
    ''' 2 and slot 4 give 5), then sent with SETOVERLAYCNT and REDEFOVERLAYS. For a .JOB overlay,
    ''' the folder is created first.
    ''' </summary>
    Public Sub tpsSetOverlay(ByVal iOverNum As Integer, ByVal strOverlay As String, ByVal bSnap As Boolean, ByVal dMinView As Double, ByVal dMaxView As Double)
        Dim vSet As Object
        Dim iCount As Integer
        iCount = CEPlan1_GetMapSettingLong(GETOVERCOUNT)
        If gbDebug Then MsgBox("Overlay Count Currently " & iCount)
        If strOverlay.ToUpper.IndexOf(".JOB") > 0 Then
            pocUtils.pbmkDir(pocUtils.jdn(strOverlay))
        End If
        Dim iTmp As Integer
        If bSnap Then
            iTmp = 1
        Else
            iTmp = 0
        End If
        vSet = strOverlay & "," & dMinView.ToString("0") & "," & dMaxView.ToString("0") & "," & iTmp
        CEPlan1_SetMapSetting(SETOVERLAY + iOverNum, vSet)
        If iOverNum + 1 > iCount Then
            iCount = iOverNum + 1
        End If
        vSet = iCount
        CEPlan1_SetMapSettingINT(SETOVERLAYCNT, vSet)
        vSet = iCount
        CEPlan1_SetMapSettingINT(REDEFOVERLAYS, vSet)
        If gbDebug Then MsgBox("Overlay Count Set To" & iCount)

    End Sub

    ''' <summary>
    ''' Imports a CSV into the .JOB form of strOver and re-applies styles. The overlay folder is
    ''' created first. The BXY and BBK forms are deleted, with failures ignored, as tpsReloadfromJOB
    ''' also does before a reload.
    ''' </summary>
    Public Sub tpsLoadCSV(ByVal strOver As String, ByVal strCSV As String)
        Dim vover As Object
        Dim vcsv As Object

        Directory.CreateDirectory(pocUtils.jdn(strOver))
        Try
            If gbDebug Then MsgBox("Del BINS " & strOver)
            File.Delete(pocUtils.extChange(strOver, "BXY"))
            File.Delete(pocUtils.extChange(strOver, "BBK"))
        Catch

        End Try

        vover = pocUtils.extChange(strOver, "JOB")
        vcsv = strCSV
        If gbDebug Then MsgBox("Load " & vcsv & " into " & vover)
        CEPlan1_QuickImport(vover, vcsv)
        If gbDebug Then MsgBox("Style " & vover)
        CEPlan1_ReApplyStyles(vover)

        If gbDebug Then MsgBox("Load Done")
    End Sub


    ''' <summary>
    ''' Writes attribute iAttrib of a point. CEPlan1_GetMapPointAdditional converts the value to an
    ''' integer.
    ''' </summary>
    Private Function SetMapAttribute(ByVal iOver As Integer, ByVal iPtID As Integer, ByVal iAttrib As Integer, ByVal vValue As Object) As Boolean
        SetMapAttribute = False
        Dim vOver As Object
        Dim vPtId As Object
        Dim vAtt As Object
        vOver = iOver
        vPtId = iPtID
        vAtt = iAttrib
        CEPlan1_GetMapPointAdditional(vOver, vPtId, vAtt, vValue)
        If CEPlan1_jsErr() <> "" Then
            Exit Function
        End If
        SetMapAttribute = True
    End Function
    ''' <summary>
    ''' Reads attribute iAttrib of a point as text from jsCmd. As used in this class, -19 gives the
    ''' style number, -20 the point code, -21 and -23 x,y,z, and -24 x,y for selection.
    ''' </summary>
    Private Function GetMapAttribute(ByVal iOver As Integer, ByVal iPtID As Integer, ByVal iAttrib As Integer) As String
        Dim vOver As Object
        Dim vPtId As Object
        Dim vAtt As Object
        Dim vVal As Object
        GetMapAttribute = ""
        vOver = iOver
        vPtId = iPtID
        vAtt = iAttrib
        vVal = 0

        CEPlan1_GetMapPointAdditional(vOver, vPtId, vAtt, vVal)
        If CEPlan1_jsErr() <> "" Then
            Exit Function
        End If
        GetMapAttribute = CEPlan1_jsCmd()

    End Function
    Private Sub RemoveOldPoint(ByVal iOver As Integer, ByVal iPtID As Integer)
        Dim vOver As Object
        Dim vPtId As Object
        vOver = iOver
        vPtId = iPtID
        CEPlan1_RemovePointNum(vOver, vPtId)
    End Sub
    ''' <summary>
    ''' Moves a point by removing it and adding it again under the same id, with its old style
    ''' number and code. If either cannot be read, the point is left in place.
    ''' </summary>
    Public Sub tpsMovePoint(ByVal iOver As Integer, ByVal iPtID As Integer, ByVal x As Double, ByVal y As Double, ByVal z As Double)
        Dim iStyle As Integer
        Dim strCode As String = ""

        Dim sRet As String
        sRet = GetMapAttribute(iOver, iPtID, -19)
        If sRet = "" Then
            Exit Sub
        End If
        iStyle = Val(sRet)

        strCode = GetMapAttribute(iOver, iPtID, -20)
        If strCode = "" Then
            Exit Sub
        End If

        RemoveOldPoint(iOver, iPtID)

        AddNewPoint(iOver, iPtID, x, y, z, strCode, iStyle)
    End Sub
    '<enhancement>
    Public Function tpsReStylePoint(ByVal iOver As Integer, ByVal iPtID As Integer, ByVal strNewStyle As String, ByVal bFullRestyle As Boolean) As Boolean
        ' A full restyle re-adds the point at its stored x,y,z with strNewStyle as its code and
        ' style -1, the value tpsAddMapPoint passes for an uncached code. Otherwise only attribute
        ' 22 is set, to the index found for strNewStyle in STYLE.txt plus one. An unknown style
        ' returns False with no change.
        If bFullRestyle Then
            Dim sFullCode As String = GetMapAttribute(iOver, iPtID, -21)
            If sFullCode = "" Then
                Exit Function
            End If
            RemoveOldPoint(iOver, iPtID)
            AddNewPoint(iOver, iPtID, pocUtils.nef(0, sFullCode), pocUtils.nef(1, sFullCode), pocUtils.nef(2, sFullCode), strNewStyle, -1)
        Else
            Dim iSt As Integer
            Dim s As String
            Dim sFil As String = gstrReqPath & "\STYLE.txt"
            iSt = 0
            s = pocUtils.GetSetting(strNewStyle, sFil, iSt)
            If s = "" Then
                Return False
            Else
                SetMapAttribute(iOver, iPtID, 22, iSt + 1)
            End If
        End If
        Return True
    End Function
    '</enhancement>
    Public Sub tpsShowOverlayDef()
        CEPlan1_dlgShowOvrManager()
    End Sub
    ''' <summary>
    ''' In batch mode for this overlay, the point is written to BATCH.CSV as id,x,y,z,code and 0 is
    ''' returned. Otherwise it goes to the control. A code equal to the last one added passes the
    ''' cached style number. A new code passes -1, then reads back the chosen style with attribute
    ''' -19 and caches it. The cache keys on the code alone, whatever the overlay.
    ''' </summary>
    Public Function tpsAddMapPoint(ByVal iOver As Integer, ByVal iPtID As Integer, ByVal x As Double, ByVal y As Double, ByVal z As Double, ByVal strCode As String) As Integer
        If giBatchOverlay = iOver Then
            gBatchWriter.WriteLine(iPtID & "," & x.ToString("0.000") & "," & y.ToString("0.000") & "," & z.ToString("0.000") & "," & strCode)
            Exit Function
        End If


        If gstrLastStyleAdded = strCode Then
            AddNewPoint(iOver, iPtID, x, y, z, strCode, giLastStyleAdded)
            ' An id of 0 or less asks the control to assign one, which comes back in jsCmd.
            If iPtID <= 0 Then
                tpsAddMapPoint = Val(CEPlan1_jsCmd()) 'JS will return pt id if requested
            Else
                tpsAddMapPoint = iPtID
            End If
        Else
            AddNewPoint(iOver, iPtID, x, y, z, strCode, -1)
            If iPtID <= 0 Then
                tpsAddMapPoint = Val(CEPlan1_jsCmd()) 'JS will return pt id if requested
            Else
                tpsAddMapPoint = iPtID
            End If

            giLastStyleAdded = Val(GetMapAttribute(iOver, tpsAddMapPoint, -19))
            gstrLastStyleAdded = strCode
        End If
        If gbDebug Then MsgBox("Pt " & tpsAddMapPoint & " added")
        If giGhostNodeCnt > 0 Then
            RedrawGhostPoly()
        End If
    End Function

    ''' <summary>
    ''' Adds a node of linear feature iLinearID. The code becomes CODE(id), so FENCE with id 7 gives
    ''' FENCE(7), which GetFeatureClass and handleMyClick2Event later split again. Batch mode writes
    ''' the node to BATCH.CSV and returns 0. Otherwise the return value is whatever the control
    ''' leaves in jsCmd.
    ''' </summary>
    Public Function tpsAddMapLinearNode(ByVal iOver As Integer, ByVal iNodeID As Integer, ByVal x As Double, ByVal y As Double, ByVal z As Double, ByVal strCode As String, ByVal iLinearID As Integer) As Integer
        strCode = strCode & "(" & iLinearID & ")"
        If giBatchOverlay = iOver Then
            gBatchWriter.WriteLine(iNodeID & "," & x.ToString("0.000") & "," & y.ToString("0.000") & "," & z.ToString("0.000") & "," & strCode)
            Exit Function
        End If

        AddNewPoint(iOver, iNodeID, x, y, z, strCode, -1)
        tpsAddMapLinearNode = Val(CEPlan1_jsCmd())
        If gbDebug Then MsgBox("Pt " & tpsAddMapLinearNode & " added")
        If giGhostNodeCnt > 0 Then
            RedrawGhostPoly()
        End If
    End Function
    ''' <summary>
    ''' In batch mode, ids count up from 1 after tpsSetBatchMode resets the counter. Otherwise the
    ''' control supplies the next number, raised to 1 if it is 0 or less.
    ''' </summary>
    Public Function tpsGetNextLinearID(ByVal iOver As Integer) As Integer

        Dim vNext As Object
        If giBatchOverlay = iOver Then
            giNextBatchLinearID += 1
            tpsGetNextLinearID = giNextBatchLinearID
        Else
            vNext = iOver
            CEPlan1_SetMapSettingINT(NEXTSTRINGNUMBER, vNext)
            tpsGetNextLinearID = Val(CEPlan1_jsCmd())
            If tpsGetNextLinearID < 1 Then
                tpsGetNextLinearID = 1
            End If
        End If

    End Function


    ''' <summary>
    ''' Removes the point and, if it has text attached, updates that text to empty.
    ''' </summary>
    Public Sub tpsDelPoint(ByVal iOver As Integer, ByVal iPtID As Integer)
        RemoveOldPoint(iOver, iPtID)
        If tpsGetPointAnnotation(iOver, iPtID) <> "" Then
            tpsSetPointAnnotation(iOver, iPtID, "", True, 0)
        End If
    End Sub
    ''' <summary>
    ''' One flag drives both the scale display and active edges.
    ''' </summary>
    Public Sub tpsSetActiveEdges(ByVal bOn As Boolean)
        Dim vb As Object
        If bOn Then
            vb = 1
        Else
            vb = 0
        End If
        CEPlan1_SetMapSettingINT(SCALEDISPLAYMODE, vb)
        If bOn Then
            vb = 1
        Else
            vb = 0
        End If
        CEPlan1_SetMapSettingINT(SETACTIVEEDGES, vb)
    End Sub
    ''' <summary>
    ''' Stores a trace polygon that is drawn again after each redraw, point add and click. The nodes
    ''' are copied, so ptArray must hold at least iNodeCnt elements, and later changes to it have no
    ''' effect. A style name found in STYLE.txt sets giTraceStyle to the value the lookup leaves in
    ''' iStyle. An empty or unknown name keeps the previous trace style. A count of 0 stops the
    ''' drawing.
    ''' </summary>
    Public Sub tpsSetTracePoly(ByVal iNodeCnt As Integer, ByRef ptArray() As pt3d, ByVal bClose As Boolean, Optional ByVal sStyle As String = "")
        giGhostNodeCnt = iNodeCnt
        gbGhostClose = bClose
        ReDim giGhostNodes(giGhostNodeCnt)

        For i As Integer = 0 To giGhostNodeCnt - 1
            giGhostNodes(i) = ptArray(i)
        Next

        Dim iStyle As Integer
        Dim sRes As String
        Dim sFil As String
        If sStyle <> "" Then
            iStyle = 0
            sFil = gstrReqPath & "\STYLE.txt"
            sRes = pocUtils.GetSetting(sStyle, sFil, iStyle)
            If sRes <> "" Then
                giTraceStyle = iStyle
            End If
        End If

        CEPlan1_Refresh()
        If giGhostNodeCnt > 0 Then
            RedrawGhostPoly()
        End If
    End Sub

    Public Sub mySetDebug(ByVal bDebug As Boolean)
        gbDebug = bDebug
    End Sub
    ''' <summary>
    ''' Deletes the data files of the overlay in slot iOver (its BXY, BBK, JOB, FET, RPT and BTB
    ''' forms). Returns False when the slot has no overlay. The control itself is not called here.
    ''' </summary>
    Public Function tpsClearOverlay(ByVal iOver As Integer) As Boolean
        tpsClearOverlay = False
        Dim sOver As String = ""
        sOver = GetOverlayAtIndex(iOver)
        If sOver = "" Then Exit Function
        If File.Exists(pocUtils.extChange(sOver, "BXY")) Then
            File.Delete(pocUtils.extChange(sOver, "BXY"))
        End If
        If File.Exists(pocUtils.extChange(sOver, "BBK")) Then
            File.Delete(pocUtils.extChange(sOver, "BBK"))
        End If

        ' The overlay's own job file keeps the case its caller gave the extension.
        Dim sJob As String = If(sOver.EndsWith(".JOB", StringComparison.OrdinalIgnoreCase), sOver, pocUtils.extChange(sOver, "JOB"))
        If File.Exists(sJob) Then
            File.Delete(sJob)
        End If
        If File.Exists(pocUtils.extChange(sOver, "FET")) Then
            File.Delete(pocUtils.extChange(sOver, "FET"))
        End If
        If File.Exists(pocUtils.extChange(sOver, "RPT")) Then
            File.Delete(pocUtils.extChange(sOver, "RPT"))
        End If

        If File.Exists(pocUtils.extChange(sOver, "BTB")) Then
            File.Delete(pocUtils.extChange(sOver, "BTB"))
        End If
        Return True
    End Function
    ''' <summary>
    ''' Deletes the BXY and BBK forms of strJOB, then sends REDEFOVERLAYS -96.
    ''' </summary>
    Public Sub tpsReloadfromJOB(ByVal strJOB As String)
        File.Delete(pocUtils.extChange(strJOB, "BXY"))
        File.Delete(pocUtils.extChange(strJOB, "BBK"))

        Dim vSet As Object = -96
        CEPlan1_SetMapSettingINT(REDEFOVERLAYS, vSet)
    End Sub

    ''' <summary>
    ''' Reads mult.mrk. On each line, the text before the first colon is the point id and the field
    ''' after the first ] is the overlay. The array is grown to one element more than the count
    ''' read, so use the returned count, not the array length. With no file, the array is left as it
    ''' was and 0 is returned.
    ''' </summary>
    Public Function tpsGetSelectedList(ByRef ptidList() As ptID) As Integer
        Dim iPoints As Integer = 0
        If Not File.Exists(gstrTemp & "\mult.mrk") Then
            Return 0
        End If
        Dim sr As StreamReader = New StreamReader(gstrTemp & "\mult.mrk")
        Dim strLine As String
        Dim sID As String
        Dim sOver As String
        Do
            strLine = sr.ReadLine()
            If strLine Is Nothing Then Exit Do

            sID = pocUtils.ef(0, strLine, ":")
            sOver = pocUtils.ef(1, strLine, "]")
            ReDim Preserve ptidList(iPoints + 1)
            ptidList(iPoints).iPtID = Val(sID)
            ptidList(iPoints).iOver = Val(sOver)

            iPoints = iPoints + 1
        Loop Until strLine Is Nothing

        sr.Close()

        Return iPoints
    End Function

    ''' <summary>
    ''' Sends the mode through SetMapSetting2 with code 27 and refreshes. tpsSetQuickDrawDist sends
    ''' the same code through SetMapSetting.
    ''' </summary>
    Public Sub tpsSetWindowingMode(ByVal iMode As Integer)
        Dim vSet As Object
        vSet = iMode
        CEPlan1_SetMapSetting2INT(SETQUICKDRAWDIST, vSet)
        CEPlan1_Refresh()
    End Sub

    ''' <summary>
    ''' Returns field 0 of the class's STYLE.txt entry, the type letter (P, S or A as used here), or
    ''' an empty string. Bracketed ids are reduced to their class first.
    ''' </summary>
    Public Function tpsGetFeatureClassType(ByVal strFeatureClass As String) As String
        Dim sStylesFile As String = gstrReqPath & "\STYLE.txt"
        Dim strRet As String = ""

        strFeatureClass = GetFeatureClass(strFeatureClass)

        strRet = pocUtils.GetSetting(strFeatureClass, sStylesFile, -1)

        If strRet <> "" Then
            strRet = pocUtils.ef(0, strRet, ",")
        End If

        tpsGetFeatureClassType = strRet
        Exit Function


    End Function
    'iCol  int   0xBBGGRR  (32768=Green, 255 = Red)
    Public Sub tpsSetFeatureClassType(ByVal strFeatureClass As String, ByVal sType As String, ByVal iCol As Integer, ByVal iStyle As Integer)
        ' Sets the type, style number and colour of a class in STYLE.txt, keeping any other fields
        ' of an existing entry. A new P class starts from P,16,16711680,... and any other new type
        ' from S,0,65280,...; fields 0 to 2 are then replaced. In the 0xBBGGRR form, 16711680 is
        ' 0xFF0000 (blue) and 65280 is 0x00FF00 (green).
        Dim sStylesFile As String = gstrReqPath & "\STYLE.txt"
        Dim strRet As String

        strFeatureClass = GetFeatureClass(strFeatureClass)

        strRet = pocUtils.GetSetting(strFeatureClass, sStylesFile, -1)

        If sType = "P" Then
            If strRet = "" Then
                strRet = "P,16,16711680,0,1,1,1,0,0,999,-1"
            End If
        Else
            If strRet = "" Then
                strRet = "S,0,65280,0,3,1,1,0,1,999,-1"
            End If
        End If
        strRet = pocUtils.ReplaceFieldex(0, strRet, sType, True)
        strRet = pocUtils.ReplaceFieldex(1, strRet, iStyle.ToString, True)
        strRet = pocUtils.ReplaceFieldex(2, strRet, iCol.ToString, True)

        pocUtils.SetSetting(strFeatureClass, strRet, sStylesFile)
        Exit Sub

    End Sub

    ''' <summary>
    ''' Returns the text before the first bracket, so FENCE(7) gives FENCE. Text without a bracket,
    ''' or with a bracket at position 0, is returned whole.
    ''' </summary>
    Private Function GetFeatureClass(ByVal strFeatureID As String) As String
        Dim strRet As String = strFeatureID
        Dim iBr As Integer

        iBr = strRet.IndexOf("(")
        If iBr > 0 Then
            strRet = strRet.Substring(0, iBr)
        End If
        GetFeatureClass = strRet

    End Function
    ''' <summary>
    ''' Fills the count, length, area and x,y,z of a feature. For class type S or A, the extended
    ''' record gives fields 0 to 5 in that order, with area kept only for A. Anything else is a
    ''' point: one node, zero length and area, and a position from attribute -23. Returns False when
    ''' the control returns nothing.
    ''' </summary>
    Public Function tpsGetFeatureGeoInfo(ByVal iOver As Integer, ByVal strFeatureID As String, ByRef iNumPts As Integer, ByRef dLen As Double, ByRef dArea As Double, ByRef dX As Double, ByRef dY As Double, ByRef dZ As Double) As Boolean
        strFeatureID = EnsureGotFullFeatureID(iOver, strFeatureID)

        Dim strType As String
        strType = tpsGetFeatureClassType(GetFeatureClass(strFeatureID))
        If strType = "S" Or strType = "A" Then
            Dim vOver, vID As Object
            Dim s As String
            vOver = iOver
            vID = strFeatureID
            CEPlan1_GetExtendedFeatInfo(vOver, vID)
            s = CEPlan1_jsCmd()
            If s = "" Then Return False
            iNumPts = CInt(pocUtils.nef(0, s))
            dLen = pocUtils.nef(1, s)
            If strType = "A" Then
                dArea = pocUtils.nef(2, s)
            Else
                dArea = 0
            End If
            dX = pocUtils.nef(3, s)
            dY = pocUtils.nef(4, s)
            dZ = pocUtils.nef(5, s)
        Else
            iNumPts = 1
            dLen = 0
            dArea = 0
            'Its a point!
            Dim sRet As String
            sRet = GetMapAttribute(iOver, Val(strFeatureID), -23)
            If sRet = "" Then
                Return False
            End If
            dX = pocUtils.nef(0, sRet)
            dY = pocUtils.nef(1, sRet)
            dZ = pocUtils.nef(2, sRet)
        End If
        tpsGetFeatureGeoInfo = True

    End Function
    ''' <summary>
    ''' Loads string.dmp, written by the DUMPSTRING request, where each line is node id,x,y,z. The
    ''' arrays grow one element ahead of the count. With more than two lines, a last id equal to the
    ''' first marks a closed ring: the repeated node is dropped from the count and bIsClosed is set.
    ''' For example, ids 5,6,7,5 give 3 nodes.
    ''' </summary>
    Private Function LoadDumpedStringintoArray(ByRef ptNodeArray() As pt3d, ByRef ptNodeIDArray() As Integer, ByRef bIsClosed As Boolean) As Integer
        Dim iNodes As Integer = 0
        Dim sLine As String
        If Not File.Exists(gstrTemp & "\string.dmp") Then
            Return 0
        End If
        Dim sr As StreamReader = New StreamReader(gstrTemp & "\string.dmp")
        Do
            sLine = sr.ReadLine()
            If sLine Is Nothing Then Exit Do

            iNodes = iNodes + 1
            ReDim Preserve ptNodeArray(iNodes), ptNodeIDArray(iNodes)
            ptNodeIDArray(iNodes - 1) = pocUtils.nef(0, sLine)
            ptNodeArray(iNodes - 1).x = pocUtils.nef(1, sLine)
            ptNodeArray(iNodes - 1).y = pocUtils.nef(2, sLine)
            ptNodeArray(iNodes - 1).z = pocUtils.nef(3, sLine)
        Loop Until sLine Is Nothing

        sr.Close()

        If iNodes > 2 Then
            If ptNodeIDArray(iNodes - 1) = ptNodeIDArray(0) Then
                iNodes = iNodes - 1
                bIsClosed = True
            End If
        End If

        Return iNodes
    End Function

    ''' <summary>
    ''' Returns the nodes of a feature. For linear classes the control dumps the nodes into
    ''' string.dmp, which is then read back. A point gives one node from attribute -23, with its own
    ''' number as the id. Returns False when there is no data.
    ''' </summary>
    Public Function tpsGetFeatureGeometry(ByVal iOver As Integer, ByVal strFeatureID As String, ByRef iNumPts As Integer, ByRef ptNodeArray() As pt3d, ByRef ptNodeIDArray() As Integer, ByRef bIsClosed As Boolean) As Boolean

        strFeatureID = EnsureGotFullFeatureID(iOver, strFeatureID)

        Dim strType As String
        strType = tpsGetFeatureClassType(GetFeatureClass(strFeatureID))

        If strType = "S" Or strType = "A" Then
            Dim vOver As Object
            vOver = strFeatureID & "," & iOver.ToString
            CEPlan1_SetMapSetting(DUMPSTRING, vOver)

            iNumPts = LoadDumpedStringintoArray(ptNodeArray, ptNodeIDArray, bIsClosed)

            If iNumPts <= 0 Then
                Return False
            End If

        Else
            iNumPts = 1

            Dim strRet As String
            strRet = GetMapAttribute(iOver, Val(strFeatureID), -23)
            If strRet = "" Then
                Return False
            End If
            ReDim ptNodeArray(iNumPts)
            ReDim ptNodeIDArray(iNumPts)
            ptNodeArray(0).x = pocUtils.nef(0, strRet)
            ptNodeArray(0).y = pocUtils.nef(1, strRet)
            ptNodeArray(0).z = pocUtils.nef(2, strRet)
            ptNodeIDArray(0) = Val(strFeatureID)
            bIsClosed = False
        End If

        tpsGetFeatureGeometry = True

    End Function

    ''' <summary>
    ''' Closes a feature only when its class type is A; other types return False. The redraw is
    ''' skipped while batch mode targets this overlay.
    ''' </summary>
    Public Function tpsCloseFeature(ByVal iOver As Integer, ByVal strFeatureID As String) As Boolean
        strFeatureID = EnsureGotFullFeatureID(iOver, strFeatureID)

        Dim strType As String
        strType = tpsGetFeatureClassType(strFeatureID)

        If strType = "A" Then
            CEPlan1_CloseFeature(iOver, strFeatureID)
            If giBatchOverlay <> iOver Then
                tpsRedraw()
            End If
            tpsCloseFeature = True
        End If

    End Function

    Public Function tpsGetLastError() As String
        Return CEPlan1_jsErr()
    End Function
    ''' <summary>
    ''' A feature id of -1 clears the selection by selecting at -999.999,-999.999. Otherwise the
    ''' point or linear feature is selected and, with a positive dMinZoom, zoomed to.
    ''' </summary>
    Public Function tpsSetSelected(ByVal iOver As Integer, ByVal bIsLinear As Boolean, ByVal iFeatureID As Integer, Optional ByVal dMinZoom As Double = -1) As Boolean

        tpsSetSelected = False
        If iFeatureID = -1 Then
            Call CEPlan1_SetSelectedXY(-999.999, -999.999)
            Return True
        End If

        If bIsLinear = False Then
            If SetSelectedPOINT(iOver, iFeatureID, dMinZoom) = False Then
                Exit Function
            End If
        Else
            If SetSelectedLINEAR(iOver, iFeatureID, dMinZoom) = False Then
                Exit Function
            End If
        End If
        tpsSetSelected = True

    End Function


    ''' <summary>
    ''' Removes a feature of class type S or A. Returns True whatever the type.
    ''' </summary>
    Public Function tpsRemoveLinearFeature(ByVal iOver As Integer, ByVal strFeatureID As String) As Boolean
        strFeatureID = EnsureGotFullFeatureID(iOver, strFeatureID)

        Dim strType As String
        strType = tpsGetFeatureClassType(strFeatureID)

        If strType = "S" Or strType = "A" Then
            CEPlan1_RemoveFeature(iOver, strFeatureID)
        End If
        tpsRemoveLinearFeature = True

    End Function
    ''' <summary>
    ''' Sets the selection slot (0 to 31 per the constant's note) that the next selection fills.
    ''' </summary>
    Private Sub SetIndexForNextSelection(ByVal iInx As Integer)
        CEPlan1_SetMapSetting2INT(SETNEXTSELECTIONINDEX, iInx)
    End Sub
    Private Sub ZoomOverMultiSelection(ByVal dMinZoom As Double)
        Dim sExt As String
        CEPlan1_SetMapSetting2(GETSELECTIONEXTENTS, "")

        sExt = CEPlan1_jsCmd()
        ZoomOverXYXY(sExt, dMinZoom)

    End Sub
    ''' <summary>
    ''' Selects several features into consecutive slots. The slot index only advances after a
    ''' success, so failures leave no gaps, and it is reset to 0 at the end. With a positive
    ''' dMinZoom and at least one success, the view zooms over the whole selection; otherwise the
    ''' map is redrawn. Returns the number selected.
    ''' </summary>
    Public Function tpsSetMultiSelected(ByVal iOver As Integer, ByVal bIsLinear As Boolean, ByVal iCount As Integer, ByVal iFeatureID() As Integer, Optional ByVal dMinZoom As Double = -1) As Integer

        Dim iActual As Integer = 0
        Dim ibSet As Integer = 0
        For ix As Integer = 0 To iCount - 1
            SetIndexForNextSelection(iActual)
            If bIsLinear = False Then
                If SetSelectedPOINT(iOver, iFeatureID(ix), -1) Then
                    iActual += 1
                End If
            Else
                If SetSelectedLINEAR(iOver, iFeatureID(ix), -1) Then
                    iActual += 1
                End If
            End If
        Next
        SetIndexForNextSelection(0)
        If dMinZoom > 0 And iActual > 0 Then
            ZoomOverMultiSelection(dMinZoom)
        Else
            tpsRedraw()
        End If
        tpsSetMultiSelected = iActual
    End Function
    Public Sub tpsSetFixedOverlays(ByVal iCount As Integer)
        Dim vOver As Object
        vOver = CInt(iCount)
        CEPlan1_SetMapSettingINT(FIXEDOVERLAYCOUNT, vOver)
    End Sub
    ''' <summary>
    ''' Status 1 shows the overlay and 2 hides it. tpsSetOverlayAnnotate sends 9 or 8 through the
    ''' same code.
    ''' </summary>
    Public Sub tpsSetOverlayVisible(ByVal iOver As Integer, ByVal bVis As Boolean)
        Dim vb As Object
        If bVis Then
            vb = 1
        Else
            vb = 2
        End If
        CEPlan1_SetMapSettingINT(SETOVERLAYSTATUS + iOver, vb)
    End Sub
    Public Sub tpsSetOverlayAnnotate(ByVal iOver As Integer, ByVal bAnno As Boolean)
        Dim vb As Object
        If bAnno Then
            vb = 9
        Else
            vb = 8
        End If
        CEPlan1_SetMapSettingINT(SETOVERLAYSTATUS + iOver, vb)
    End Sub
    ''' <summary>
    ''' The pixel height defaults to 16 and is scaled in CEPlan1_AddMapText.
    ''' </summary>
    Public Sub tpsSetPointAnnotation(ByVal iOver As Integer, ByVal iPtID As Integer, ByVal strText As String, ByVal bUpdate As Boolean, ByVal iColorInx As Integer, Optional ByVal iPixHgt As Integer = 16)
        CEPlan1_AddMapText(iOver, iPtID, strText, bUpdate, iColorInx, iPixHgt)

    End Sub
    Public Function tpsGetPointAnnotation(ByVal iOver As Integer, ByVal iPtID As Integer) As String
        Dim sRet As String
        sRet = CEPlan1_ReadMapText(iOver, iPtID)
        If sRet = "#NOTFOUND#" Then
            Return ""
        Else
            Return sRet
        End If
    End Function

    Public Sub tpsSetAnnotationOn(ByVal bOn As Boolean)
        Dim vSet As Object
        If bOn Then
            vSet = 1
        Else
            vSet = 0
        End If
        CEPlan1_SetMapSetting2INT(SETJOBANNOON, vSet)
    End Sub
    ''' <summary>
    ''' Asks for the overlay in slot iOver, with the index padded by 128 spaces. Field 0 of the
    ''' reply is the overlay path; the result is empty when the slot is empty.
    ''' </summary>
    Private Function GetOverlayAtIndex(ByVal iOver As Integer) As String
        Dim vOver As Object
        Dim sRet As String
        Dim strOver As String
        vOver = iOver.ToString & Space(128)
        CEPlan1_SetMapSetting2(GETOVERLAYINFO, vOver)
        sRet = CEPlan1_jsCmd()
        If sRet = "" Then
            Return ""
        End If
        strOver = pocUtils.ef(0, sRet, ",")
        Return strOver

    End Function
    ''' <summary>
    ''' Deletes the BTB form of the overlay in slot iOver. Returns False when the slot is empty.
    ''' </summary>
    Public Function tpsClearAnnotation(ByVal iOver As Integer) As Boolean
        tpsClearAnnotation = False
        Dim sOver As String = ""
        sOver = GetOverlayAtIndex(iOver)

        If sOver = "" Then Exit Function
        If File.Exists(pocUtils.extChange(sOver, "BTB")) Then
            File.Delete(pocUtils.extChange(sOver, "BTB"))
        End If

        Return True

    End Function
    'iCol  int   0xBBGGRR  (32768=Green, 255 = Red)
    Public Sub tpsSetSelectStyling(ByVal iCol As Integer, ByVal bHighlightAllNodes As Boolean)
        ' A negative colour leaves the selection colour unchanged. The node flag is always sent.
        Dim vOver As Object
        Dim vb As Object

        If iCol >= 0 Then
            vOver = iCol
            CEPlan1_SetMapSetting2INT(SETSELECTCOLOR, vOver)
        End If

        If bHighlightAllNodes Then
            vb = 1
        Else
            vb = 0
        End If
        CEPlan1_SetMapSetting2INT(SETSELECTSHOWNODES, vb)

    End Sub
    ''' <summary>
    ''' Returns the gazetteer line that starts with sSearchString followed by a comma, without its
    ''' line break. The comma stops HIGH from matching HIGH STREET,... A match counts only at the
    ''' start of the file or just after a line feed. No match, or a matching last line with no
    ''' carriage return after it, gives an empty string.
    ''' </summary>
    Private Function QuickGazFind(ByVal strGaz As String, ByVal sSearchString As String) As String
        Dim sGAZContents As String

        Dim vPtr As Integer
        Dim vCtr As Integer
        Dim bOK As Boolean

        If Not File.Exists(strGaz) Then
            Return ""
        End If

        Dim oStrReader As StreamReader = New StreamReader(strGaz)
        sGAZContents = oStrReader.ReadToEnd()
        oStrReader.Close()
        oStrReader = Nothing

        sSearchString &= ","


        vPtr = -1
        bOK = False
        Do
            vPtr = sGAZContents.IndexOf(sSearchString, vPtr + 1)
            If vPtr < 0 Then Return ""
            If vPtr = 0 Then
                bOK = True
            ElseIf sGAZContents.Substring(vPtr - 1, 1) = vbLf Then
                bOK = True
            End If
        Loop Until bOK = True

        vCtr = sGAZContents.IndexOf(vbCr, vPtr + 1)
        If vCtr < 0 Then Return ""

        Dim sLine As String
        sLine = sGAZContents.Substring(vPtr, vCtr - vPtr)

        Return sLine

    End Function

    ''' <summary>
    ''' Searches each subfolder of the gazetteer's folder for a .GAZ named by pocUtils.jfn of that
    ''' subfolder, and returns the first matching line.
    ''' </summary>
    Private Function NestedGazFind(ByVal strGaz As String, ByVal sSearchString As String) As String
        Dim sRet As String
        Dim sFolders() As String
        sFolders = IO.Directory.GetDirectories(pocUtils.jdn(strGaz))
        Dim vDir As Object
        For Each strDir As String In sFolders
            vDir = strDir & "\" & pocUtils.jfn(strDir) & ".GAZ"
            sRet = QuickGazFind(vDir, sSearchString)
            If sRet <> "" Then
                Exit For
            End If
        Next
        If sRet = "" Then
            Return ""
        End If
        Return sRet
    End Function

#Region "Background Ghost Data Highlight"
    'Gazetteer to JOB file helper...
    Public Sub tpsSetBkgndHighlight(ByVal iOver As Integer, ByVal sSearchString As String)
        ' Sends overlay,search to highlight a background entry. An empty search, such as the one
        ' tpsBkgndFind sends with overlay -1, also triggers a redraw.
        Dim vBack As String
        vBack = iOver.ToString & "," & sSearchString
        CEPlan1_SetMapSetting2(SETBKGNDHIGHTLIGHTENT, vBack)
        If sSearchString = "" Then
            tpsRedraw()
        End If
    End Sub

    'c - Interfaces AddSearchObject
    Public Function tpsBkgndFind(ByVal iOver As Integer, ByVal sSearchString As String, Optional ByVal dMinZoom As Double = -1, Optional ByVal dMaxZoom As Double = -1) As Boolean
        ' Finds sSearchString in the gazetteer beside overlay iOver (or in its subfolders),
        ' highlights it and zooms. A line such as HIGH STREET,1000,2000,150 gives x 1000, y 2000
        ' and view width 150. Min and max both 0 only centre on it; both negative only redraw.
        ' Otherwise the width is clamped, so min 300 turns 150 into 300. Returns False when the
        ' overlay or the entry is missing.
        Dim sOverlay As String = ""
        Dim dZoomToScale As Double
        Dim bMaintZoom As Boolean
        Dim vGAZ As Object
        Dim sLine As String
        tpsBkgndFind = False
        bMaintZoom = False

        If sSearchString = "" Then
            tpsSetBkgndHighlight(-1, "")
        End If

        sOverlay = GetOverlayAtIndex(iOver)
        If gbDebug Then MsgBox(sOverlay)
        If sOverlay = "" Then
            Return False
        End If


        ' A .GAZ file with the overlay's name is searched directly. Without it, the subfolders are
        ' searched.
        vGAZ = pocUtils.extChange(sOverlay, "GAZ")
        If File.Exists(vGAZ) Then
            sLine = QuickGazFind(vGAZ, sSearchString)
        Else
            sLine = NestedGazFind(vGAZ, sSearchString)
        End If


        If sLine = "" Then Return False

        If gbDebug Then MsgBox(sLine)

        dZoomToScale = pocUtils.nef(3, sLine)

        If dMinZoom = 0 And dMaxZoom = 0 Then
            'max/min not used - just display in range
            bMaintZoom = True
            dZoomToScale = -1
        ElseIf dMinZoom < 0 And dMaxZoom < 0 Then
            dZoomToScale = -1
        Else
            If dMinZoom > 0 Then 'Limit amount of zoom out
                If dZoomToScale < dMinZoom Then dZoomToScale = dMinZoom
            End If
            If dMaxZoom > 0 Then 'Limit amount of zoom out
                If dZoomToScale > dMaxZoom Then dZoomToScale = dMaxZoom
            End If
        End If
        tpsSetBkgndHighlight(iOver, sSearchString)
        If gbDebug Then MsgBox("Now Zoom? Maintain:" & bMaintZoom & "new ex:" & dZoomToScale)

        If dZoomToScale > 0 Or bMaintZoom = True Then
            tpsZoomToXY(pocUtils.nef(1, sLine), pocUtils.nef(2, sLine), dZoomToScale)
        Else
            tpsRedraw()
        End If

        Return True

    End Function
#End Region
    ''' <summary>
    ''' Sets the mode and distance used by later REFRESHGM requests, and whether to ask through the
    ''' built-in menu first.
    ''' </summary>
    Public Sub tpsSetDemandSettings(ByVal iSource As Integer, ByVal dDist As Double, ByVal bUseMapViewMenu As Boolean)
        giWMSmode = iSource
        gdWMSIdealDist = dDist
        gbIntrinsicDemandMenu = bUseMapViewMenu
    End Sub
    Public Sub tpsSetPenModeIcon(ByVal iMode As Integer)
        CEPlan1_SetMapSetting2INT(SETPENMODEICON, iMode)
    End Sub
    Public Sub tpsSetSoftButton(ByVal iBtn As Integer, ByVal iFunction As Integer)
        'f2 = 1, FN=2 (default)
        Dim s As String
        ' The button and function travel to the control as one comma-separated text value.
        s = iBtn.ToString & "," & iFunction.ToString
        CEPlan1_SetMapSetting2(SETSOFTBUTTONFUNCTION, s)

    End Sub

    Public Sub tpsGPSIcon(ByVal iIcon As Integer)
        CEPlan1_SetMapSetting2INT(SETGPSXHAIR, iIcon)
    End Sub

    ''' <summary>
    ''' Sends REDEFOVERLAYS with 1000 plus the slot number.
    ''' </summary>
    Public Sub tpsRemoveOverlay(ByVal iOverlay As Integer)

        CEPlan1_SetMapSettingINT(REDEFOVERLAYS, SETOVERLAYSTATUS + iOverlay)
    End Sub

    Public Sub tpsSetOverlayCount(ByVal iCount As Integer)
        Dim vSet As Object
        vSet = iCount
        CEPlan1_SetMapSettingINT(SETOVERLAYCNT, vSet)
        vSet = iCount
        CEPlan1_SetMapSettingINT(REDEFOVERLAYS, vSet)

    End Sub
    '<enhancement>
    Public Sub tpsSetBatchMode(ByVal bBatchModeOn As Boolean, ByVal iOver As Integer)
        ' Batch mode collects points and nodes for one overlay in BATCH.CSV instead of sending
        ' each to the control. Switching on deletes any old file, opens the writer and resets the
        ' linear ids. Switching off closes the writer and, when the file has data, imports it into
        ' slot iOver as given in this call and re-applies styles. Switching off when batch mode is
        ' not on does nothing.
        Dim sBatchFile As String = gstrTemp & "\BATCH.CSV"
        Dim vOver As String

        If bBatchModeOn Then
            pocUtils.pbFileKill(sBatchFile)
            gBatchWriter = New StreamWriter(sBatchFile)
            giBatchOverlay = iOver
            giNextBatchLinearID = 0
        Else
            If gBatchWriter Is Nothing Then Exit Sub
            gBatchWriter.Close()
            gBatchWriter = Nothing
            giBatchOverlay = -1
            If pocUtils.pbfilelen(sBatchFile) <= 0 Then Exit Sub

            vOver = GetOverlayAtIndex(iOver)
            If vOver = "" Then Exit Sub
            If gbDebug Then MsgBox("JOB:" & vOver & "=" & vOver.Length)
            If gbDebug Then MsgBox("XYZ:" & sBatchFile)


            CEPlan1_QuickImport(vOver, sBatchFile)
            CEPlan1_ReApplyStyles(vOver)
        End If
    End Sub

    ''' <summary>
    ''' Reloads STYLE.txt into the control, for example after tpsSetFeatureClassType has changed it,
    ''' and redraws.
    ''' </summary>
    Public Sub tpsReloadStyles()
        Dim s As Object = gstrReqPath & "\STYLE.txt"
        CEPlan1_SetMapSetting(REDEFSTYLES, s)
        tpsRedraw()
    End Sub

#Region "Background Data Click Info (Beta)"
    ''' <summary>
    ''' Empty unless the last click hit a background layer, as handleMyClick2Event decides.
    ''' </summary>
    Public Function tpsGetClickedBackgroundAttribute() As String
        Return gstrLastBackgroundData
    End Function

#End Region

    ''' <summary>
    ''' Takes the font list text in the form SetFontFromStyleFile reads from the 'FONTLIST line.
    ''' </summary>
    Public Sub tpsSetFontList(ByVal strFonts As String)
        CEPlan1_SetMapSetting2(CELOADFONTS, strFonts)
    End Sub
    ''' <summary>
    ''' Writes a string value under the application's key in the current user's registry, creating
    ''' the key if needed. Returns False on any error.
    ''' </summary>
    Private Function SetOfficeRegistry(ByVal sItem As String, ByVal sVal As String) As Boolean
        Try
            Dim regKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\pridevik\Office", True)
            If regKey Is Nothing Then
                regKey = Registry.CurrentUser.CreateSubKey("Software\pridevik\Office")
            End If
            regKey.SetValue(sItem, sVal)
            regKey.Close()
            regKey = Nothing
            Return True
        Catch
        End Try
        Return False
    End Function
    ''' <summary>
    ''' The web map server: the "mapserver" setting (a base address) where it is set, else the default.
    ''' </summary>
    Private Function WebMapServer(ByVal sDefault As String) As String
        Dim sServer As String = GetOfficeRegistry("mapserver")
        If sServer = "" Then Return sDefault
        Return sServer
    End Function
    ''' <summary>
    ''' Reads a value from the same key. A missing key or an error gives an empty string. A missing
    ''' value gives Nothing, which VB treats as equal to an empty string in the = "" tests of the
    ''' callers.
    ''' </summary>
    Private Function GetOfficeRegistry(ByVal sItem As String) As String
        Dim sRet As String = ""
        Try
            Dim regKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\pridevik\Office", False)
            If regKey Is Nothing Then
                Exit Try
            End If
            sRet = regKey.GetValue(sItem)
            regKey.Close()
            regKey = Nothing
        Catch
        End Try


        Return sRet
    End Function

    ''' <summary>
    ''' Runs start-up actions. Set the required-files folder before tpsInit. Clearing empties and
    ''' recreates the working folder, or &lt;cpnpath&gt;\temp\fm when the cpnpath registry value is
    ''' set.
    ''' </summary>
    Public Sub tpsStartupOptions(ByVal eSystemFolder As enumSystemFolders, ByVal sNewFolder As String)
        If eSystemFolder = enumSystemFolders.SETREQUIREDFILESFOLDER Then
            gstrReqPath = sNewFolder
        ElseIf eSystemFolder = enumSystemFolders.SETTEMPFOLDER Then
        ElseIf eSystemFolder = enumSystemFolders.CLEARTEMPFOLDER Then
            Dim sTmp As String
            sTmp = gstrTemp
            Dim sDefPath As String
            sDefPath = GetOfficeRegistry("cpnpath")
            If sDefPath <> "" Then
                sTmp = sDefPath & "\temp\fm"
            End If
            pocUtils.pbKillFolder(sTmp)
            pocUtils.pbmkDir(sTmp)
        ElseIf eSystemFolder = enumSystemFolders.PREVENTOVERLAYLOAD Then

            Dim vSet As Object = 1
            CEPlan1_SetMapSetting2INT(PREVENTOVERLAYRELOAD, vSet)
        End If
    End Sub
    Public Sub tpsSetQuickDrawDist(ByVal dQuickDrawDist As Double)
        Dim vSet As Object
        vSet = CInt(dQuickDrawDist)
        ' CInt rounds the distance to an integer, with halves going to the even neighbour, before
        ' it is sent.
        CEPlan1_SetMapSettingINT(SETQUICKDRAWDIST, vSet)
    End Sub

    Public Sub tpsSetAutoHighlight(ByVal bOn As Boolean)
        Dim vSet As Object
        If bOn Then
            vSet = 1
        Else
            vSet = 0

        End If
        CEPlan1_SetMapSetting2INT(SETAUTOHILIGHT, vSet)

    End Sub

    ''' <summary>
    ''' Optional translator. GT returns text untouched while it is Nothing.
    ''' </summary>
    Public glang As Language

    Private Function GT(ByVal str As String) As String
        If glang Is Nothing Then
            Return str
        End If
        GT = glang.TranslatedString(str)
    End Function
    Private Function GetAppPath() As String
        Dim s As String
        s = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().GetModules()(0).FullyQualifiedName)

        ' Strips a trailing backslash so callers can append \name.
        If s.Substring(s.Length - 1, 1) = "\" Then
            s = s.Substring(0, s.Length - 1)
        End If
        Return s
    End Function
    ''' <summary>
    ''' Sets the paths and registers the CFCOM licence before InitializeComponent builds the form's
    ''' controls.
    ''' </summary>
    Public Sub New()
        gstrAppPath = GetAppPath()
        gstrReqPath = gstrAppPath & "\Required Files"
        Odyssey.CFCOM.ComObject.AddLicense("YOUR_CFCOM_LICENCE_KEY")

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub


    ''' <summary>
    ''' Routes control events by name. MyClick2 parameters are point id, x, y, then code and overlay
    ''' at 4 and 5; parameter 3 is not read. Progress carries one message and RedrawComplete carries
    ''' none. Other names are ignored.
    ''' </summary>
    Private Sub CEPlan1_ComEvent(ByVal sender As Object, ByVal e As Odyssey.CFCOM.ComEventArgs) Handles CEPlan1.ComEvent
        Select Case e.Name
            Case "MyClick2"
                handleMyClick2Event(Val(e.Parameters(0).ToString), Val(e.Parameters(1).ToString), Val(e.Parameters(2).ToString), e.Parameters(4).ToString, Val(e.Parameters(5).ToString))
            Case "Progress"
                handleMyProgress(e.Parameters(0).ToString)
            Case "RedrawComplete"
                handleMyRedrawComplete()
        End Select
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ' The source mode is the first character of the combo text, so an entry starting with 3
        ' selects mode 3.
        giWMSmode = Val(cboDemandSource.Text.Substring(0, 1))
        gdWMSIdealDist = Val(cboDemandDist.Text)
        panelDS.Hide()
        MsgBox(gdWMSIdealDist)
    End Sub

    ''' <summary>
    ''' Raised from handleMyClick2Event. iLinearID is -1 for clicks without a bracketed id, and
    ''' bIsMulti reports a non-empty mult.mrk.
    ''' </summary>
    Public Event MapClickSet(ByVal iPtId As Integer, ByVal X As Double, ByVal Y As Double, ByVal iOver As Integer, ByVal strCode As String, ByVal bIsMulti As Boolean, ByVal iLinearID As Integer)
    ''' <summary>
    ''' Carries progress messages not handled here, plus the REQXY2LL request, which a handler
    ''' answers through tps_strLatLng.
    ''' </summary>
    Public Event MapProgress(ByVal strMessage As String)
    Public Event RedrawComplete()

End Class

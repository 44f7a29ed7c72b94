/*
 * Shows the current site's map layers with the scan's measurement points, the GPS breadcrumb path
 * and a live GPS marker, and animates a GPS-signal indicator in the header. InitializeControls
 * builds and configures the map control. InitializeData loads map files only when the site or
 * event changes, then plots points and path and shows an error label when maps or a coordinate
 * system are missing. While the screen is active, a 2-second timer extends the path incrementally,
 * moves the GPS marker and detects a user pause of an integrated scan. A 200 ms timer steps the
 * signal animation, and a background thread keeps IsWorking true until deactivation sets the
 * cancel flag. Zoom steps from the map bar are counted and saved to user settings on deactivation.
 */
using System;
using System.Drawing;
using System.Text;
using System.Windows.Forms;
using Norlanor;
using Norlanor.Forms;
using Brimeto.BELLENO.Mobile;

namespace SiteFID_Monitor
{
	public class Screen_Map : NorlanorScreen
	{
		private MapView withEventsField_m_mapView;
		/// <summary>
		/// The setter moves the click handler from the old control to the new one, so assigning
		/// null also detaches it; the two timer properties below follow the same pattern.
		/// </summary>
		private MapView m_mapView
		{
			get { return withEventsField_m_mapView; }
			set
			{
				if (withEventsField_m_mapView != null)
				{
					withEventsField_m_mapView.MapClickSet -= m_mapView_MapClickSet;
				}
				withEventsField_m_mapView = value;
				if (withEventsField_m_mapView != null)
				{
					withEventsField_m_mapView.MapClickSet += m_mapView_MapClickSet;
				}
			}
		}

		/// <summary>
		/// Count of zoom steps relative to level 12; the stored zoom level is 12 minus this value.
		/// </summary>
		public int m_zoom_offset_level;

		private UIPanel m_MapBar;

		private bool m_IsAnnotationOn;

		private SiteEventHeader m_currentSiteEventHeader;

		private System.Windows.Forms.Timer withEventsField_m_tmrGPSMap;
		private System.Windows.Forms.Timer m_tmrGPSMap
		{
			get { return withEventsField_m_tmrGPSMap; }
			set
			{
				if (withEventsField_m_tmrGPSMap != null)
				{
					withEventsField_m_tmrGPSMap.Tick -= m_tmrGPSMap_Tick;
				}
				withEventsField_m_tmrGPSMap = value;
				if (withEventsField_m_tmrGPSMap != null)
				{
					withEventsField_m_tmrGPSMap.Tick += m_tmrGPSMap_Tick;
				}
			}
		}

		private ExceedancePoint m_TargetExceedancePoint;

		private bool m_HasMaps;
		private bool m_HasMapDirectory;


		private System.Windows.Forms.Label m_lblNoMap;
		/// <summary>
		/// Index of the last breadcrumb drawn, or -1 after a path reset, so each timer tick adds
		/// only newer breadcrumbs.
		/// </summary>
		private int m_lastPathIndexRecorded;
		private int m_lastLineIDRecorded;
		/// <summary>
		/// Guards the map bar subscription so repeated InitializeData calls attach the handler
		/// once; Dispose clears it.
		/// </summary>
		private bool m_MapBarFieldClickedSubscribed;

		private System.Windows.Forms.Timer withEventsField_m_AnimationTimer;
		private System.Windows.Forms.Timer m_AnimationTimer
		{
			get { return withEventsField_m_AnimationTimer; }
			set
			{
				if (withEventsField_m_AnimationTimer != null)
				{
					withEventsField_m_AnimationTimer.Tick -= m_AnimationTimer_Tick;
				}
				withEventsField_m_AnimationTimer = value;
				if (withEventsField_m_AnimationTimer != null)
				{
					withEventsField_m_AnimationTimer.Tick += m_AnimationTimer_Tick;
				}
			}
		}

		private int m_animationSequence;
		private int m_animationLength;
		private System.Threading.Thread m_workThread;
		private bool m_working;
		private bool m_cancel;
		private bool m_hasError;
		private bool m_pauseWhenComplete;
		private UIPanel m_gps_Header;
		private bool m_is_bad_ppm;
		/// <summary>
		/// The animation timer exists from construction, and AnimationInterval reads and writes its
		/// interval directly.
		/// </summary>
		public Screen_Map(string FormBlueprintFile) : base(FormBlueprintFile)
		{
			m_AnimationTimer = new System.Windows.Forms.Timer();
			m_AnimationTimer.Interval = 200;
			m_animationLength = 3;
		}

		public ExceedancePoint ExceedancePoint
		{
			get { return m_TargetExceedancePoint; }
			set { m_TargetExceedancePoint = value; }
		}

		public bool HasMaps
		{
			get { return m_HasMaps; }
			set { m_HasMaps = value; }
		}

		public bool HasMapDirectory
		{
			get { return m_HasMapDirectory; }
			set { m_HasMapDirectory = value; }
		}


		/// <summary>
		/// Collects every reason the map cannot be shown into the label text; the label is visible
		/// and the map hidden only when at least one reason applies.
		/// </summary>
		private void CheckMapErrors()
		{
			bool HasErrors = false;
			StringBuilder sb = new StringBuilder();

			sb.AppendLine("Map Not Available");

			if (!(m_HasMapDirectory))
			{
				HasErrors = true;
				sb.AppendLine();
				sb.AppendLine("- Map Folder Not Found");

				if (m_currentSiteEventHeader != null && m_currentSiteEventHeader.Site != null)
				{
					sb.AppendLine("    ");
					sb.AppendLine(m_currentSiteEventHeader.Site.MapDirectory);
				}
			}

			if (!(m_HasMaps))
			{
				HasErrors = true;
				sb.AppendLine();
				sb.AppendLine("- No Map Layers Loaded");
			}

			if (!(FastMapService.HasCoordinateSystem))
			{
				HasErrors = true;
				sb.AppendLine();
				sb.AppendLine("- No Coordinate System");
			}

			m_lblNoMap.Text = sb.ToString();
			m_lblNoMap.Visible = HasErrors;
			m_mapView.Visible = !(HasErrors);
		}

		/// <summary>
		/// The map bar handler is removed before base disposal; the map control is disposed
		/// afterwards only if it is not already disposed, and the property setter also detaches its
		/// click handler.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			if (disposing)
			{
				if (m_MapBar != null)
				{
					m_MapBar.FieldClicked -= m_MapBar_FieldClicked;
					m_MapBarFieldClickedSubscribed = false;
				}
			}
			base.Dispose(disposing);

			if (m_mapView != null)
			{
				if (!(m_mapView.IsDisposed))
				{
					m_mapView.Dispose();
				}
				m_mapView = null;
				GC.Collect();
			}
		}

		protected override void InitializeControls()
		{
			base.InitializeControls();

			try
			{
				// Only a file whose attributes are exactly ReadOnly is changed; a read-only file
				// carrying other flags as well does not match, and any error is ignored.
				System.IO.FileInfo FI = new System.IO.FileInfo(@"\Program Files\ProSEM\required files\STYLE.BIN");
				if (FI.Attributes == System.IO.FileAttributes.ReadOnly)
				{
					FI.Attributes = System.IO.FileAttributes.Normal;
				}
			}
			catch (Exception)
			{
			}

			m_tmrGPSMap = new System.Windows.Forms.Timer();
			m_tmrGPSMap.Interval = 2000;

			// The map control is detached, sized to 240x160 at y=70, then attached; the error
			// label reuses the same bounds so it sits exactly over the map.
			m_mapView = new MapView();

			m_mapView.Parent = null;
			m_mapView.Bounds = new System.Drawing.Rectangle(0, 70, 240, 160);
			m_mapView.Parent = this;

			m_lblNoMap = new System.Windows.Forms.Label();
			m_lblNoMap.Bounds = m_mapView.Bounds;
			m_lblNoMap.Parent = this;
			m_lblNoMap.Visible = false;
			m_lblNoMap.BackColor = Color.Red;
			m_lblNoMap.ForeColor = Color.White;

			m_mapView.tps_bInternalSystemMenu = false;

			m_mapView.tpsSetActiveEdges(true);
			m_mapView.tpsSetSoftButton(0, 0);
			m_mapView.tpsSetSoftButton(1, 0);
			m_mapView.tpsSetSoftButton(2, 0);
			m_mapView.tpsSetSoftButton(3, 0);
			m_mapView.tpsSetSoftButton(4, 0);
			m_mapView.tpsSetSoftButton(5, 0);
			m_mapView.tpsSetSoftButton(6, 0);
			m_mapView.tpsSetSoftButton(7, 4);


			m_mapView.tpsSetWindowingMode(1);

			m_IsAnnotationOn = true;

			m_mapView.tpsSetAnnotationOn(m_IsAnnotationOn);

			m_mapView.tpsSetLicenceKey("YOUR_MAPVIEW_LICENCE_KEY");
			// Initialization runs after all the settings above have been applied, followed by a
			// first redraw.
			m_mapView.tpsInit();
			m_mapView.tpsRedraw();
		}

		/// <summary>
		/// The cursor is disposed on both the success and the exception path; errors are logged
		/// rather than thrown to the screen framework.
		/// </summary>
		protected override void InitializeData()
		{
			m_MapBar = (UIPanel)GetExtendedAttribute("dp_MapBar");
			if (!(m_MapBarFieldClickedSubscribed))
			{
				m_MapBar.FieldClicked += m_MapBar_FieldClicked;
				m_MapBarFieldClickedSubscribed = true;
			}

			m_gps_Header = (UIPanel)GetExtendedAttribute("dp_Header");

			// The cursor is optional, and a failure to create it only logs and leaves it null.
			AnimatedWaitCursor c = null;

			try
			{
				try
				{
					c = new AnimatedWaitCursor();
				}
				catch (Exception ex)
				{
					LoggingService.Log('E', "Error starting animated cursor:" + ex.Message);
				}

				base.InitializeData();

				// Drawing is suspended while layers, points and path change, and re-enabled before
				// the cursor is released.
				m_mapView.tpsSetRedraw(false);

				SiteEventHeader currentSiteEvent = null;
				currentSiteEvent = FIDService.CurrentScan.SiteEventHeader;

				bool SiteEventHeaderChanged = false;
				// A change is a first call, a different site ID or a different event name; only
				// then are the overlay files reloaded and the path and points rebuilt from
				// scratch.
				if (m_currentSiteEventHeader == null || m_currentSiteEventHeader.Site.ID != currentSiteEvent.Site.ID || m_currentSiteEventHeader.Event != currentSiteEvent.Event)
				{
					m_currentSiteEventHeader = currentSiteEvent;
					SiteEventHeaderChanged = true;
				}

				if (SiteEventHeaderChanged)
				{
					LoadOverlays();
				}

				// Points and path are plotted only when a map directory, enough layers and a
				// coordinate system all exist, because positions go through the coordinate
				// transform.
				if (m_HasMapDirectory && m_HasMaps && FastMapService.HasCoordinateSystem)
				{
					PlotCurrentPath(SiteEventHeaderChanged);
					PlotCurrentPoints(SiteEventHeaderChanged);
				}

				// Layer visibility is re-applied on every initialization, so IsActive changes take
				// effect even when the site is unchanged.
				CheckOverlayVisibility();

				CheckMapErrors();

				m_mapView.tpsSetRedraw(true);

				if (c != null)
				{
					c.Dispose();
				}
			}
			catch (Exception ex)
			{
				if (c != null)
				{
					c.Dispose();
				}
				LoggingService.Log('E', "Exception trying to initialize screen map data:" + ex.Message);
			}
		}

		/// <summary>
		/// Rebuilds the overlay list from the site's map files and records whether the map
		/// directory exists and whether enough layers loaded.
		/// </summary>
		private void LoadOverlays()
		{
			// All earlier overlays are dropped before indexes are handed out again from 0.
			m_mapView.tpsSetOverlayCount(0);
			Site site = null;
			int OverlayCount = 0;

			site = m_currentSiteEventHeader.Site;
			OverlayCount = 0;

			if (System.IO.Directory.Exists(site.MapDirectory))
			{
				m_HasMapDirectory = true;

			}
			else
			{
				m_HasMapDirectory = false;

			}

			if (m_HasMapDirectory)
			{
				// Only available files get an overlay index, which is stored on the file so
				// CheckOverlayVisibility can address it later; with four files where the second is
				// unavailable, the indexes are 0, 1 and 2.
				foreach (SiteMap mapFile in site.SiteMaps)
				{
					if (mapFile.IsAvailable)
					{
						m_mapView.tpsSetOverlay(OverlayCount, site.MapDirectory + mapFile.FileName, false, mapFile.MinView, mapFile.MaxView);
						mapFile.CurrentOverlayIndex = OverlayCount;
						OverlayCount++;
					}
				}
			}

			// More than two overlays are needed for HasMaps; with exactly three, the view zooms to
			// the extent of overlay 2.
			if (OverlayCount > 2)
			{
				m_mapView.tpsZoomToOverlay(2);
			}

			if (OverlayCount > 2)
			{
				HasMaps = true;
			}
			else
			{
				HasMaps = false;
			}
		}

		/// <summary>
		/// Clears layer 0 and redraws every point from the current scan on each call.
		/// </summary>
		private void PlotCurrentPoints(bool SiteEventHeaderChanged)
		{
			m_mapView.tpsClearAnnotation(0);
			m_mapView.tpsClearOverlay(0);

			// For the "Init" event the instant measurements are plotted; for any other event each
			// exceedance point is plotted using its most recent measurement, marked as target when
			// its ID matches ExceedancePoint.
			switch (m_currentSiteEventHeader.Event)
			{
				case "Init":
					foreach (var m in FIDService.CurrentScan.SiteEventHeader.InstantMeasurements)
					{
						PlotSinglePoint(m, false);
					}
					break;
				default:
					foreach (var ep in FIDService.CurrentScan.SiteEventHeader.ExceedancePoints)
					{
						Measurement m = null;
						m = ep.Initial;
						m = ep.MostRecentMeasurement;
						if (m_TargetExceedancePoint != null && m_TargetExceedancePoint.ID == ep.ID)
						{
							PlotSinglePoint(m, true);
						}
						else
						{
							PlotSinglePoint(m, false);
						}
					}
					break;
			}

		}

		/// <summary>
		/// Draws one measurement on layer 0 with a style code chosen in priority order: target,
		/// then exceedance, then OK.
		/// </summary>
		private void PlotSinglePoint(Measurement m, bool IsTarget)
		{
			double MapX = 0.0;
			double MapY = 0.0;

			string strCode = string.Empty;

			if (IsTarget)
			{
				strCode = "Target";
			}
			else if (m.IsExceedance)
			{
				strCode = "PPM-BAD";
			}
			else
			{
				strCode = "PPM-OK";
			}

			FastMapService.TransformFromWGS84(m.Lat, m.Lon, ref MapX, ref MapY);

			int index = 0;
			index = Convert.ToInt32(m.ID);

			// The target gets its ID plus 10000, so measurement 42 is drawn as point 10042.
			if (IsTarget)
			{
				index += 10000;
			}

			m_mapView.tpsAddMapPoint(0, index, MapX, MapY, 0.0, strCode);
			// The label rounds PPM to a whole number, for example "#42: 17ppm".
			m_mapView.tpsSetPointAnnotation(0, index, "#" + m.ID + ": " + m.PPM.ToString("#0") + "ppm", false, 0, 16);
		}

		/// <summary>
		/// Appends breadcrumbs to layer 1 as path nodes, starting after the last one drawn.
		/// </summary>
		private void PlotCurrentPath(bool SiteEventHeaderChanged)
		{
			// The path restarts from index 0 when the site or event changed or the breadcrumb list
			// shrank; with 9 as the last drawn index and only 5 breadcrumbs left, 4 < 9 forces a
			// reset. The | operator evaluates both sides.
			if (SiteEventHeaderChanged | FIDService.CurrentScan.SiteEventHeader.PositionBreadcrumbs.Count - 1 < m_lastPathIndexRecorded)
			{
				m_mapView.tpsClearAnnotation(1);
				m_mapView.tpsClearOverlay(1);
				m_lastPathIndexRecorded = -1;
				m_lastLineIDRecorded = m_mapView.tpsGetNextLinearID(1);
			}

			// Nothing is drawn until there are at least two breadcrumbs.
			if (FIDService.CurrentScan.SiteEventHeader.PositionBreadcrumbs.Count > 1)
			{
				int i = 0;
				PositionBreadcrumb pb = null;
				double MapX = 0.0;
				double MapY = 0.0;

				// The breadcrumb list is locked while it is read, so it is not changed mid-walk by
				// code that locks it too.
				lock (FIDService.CurrentScan.SiteEventHeader.PositionBreadcrumbs)
				{
					for (i = m_lastPathIndexRecorded + 1; i <= FIDService.CurrentScan.SiteEventHeader.PositionBreadcrumbs.Count - 1; i++)
					{
						pb = FIDService.CurrentScan.SiteEventHeader.PositionBreadcrumbs[i];
						FastMapService.TransformFromWGS84(pb.Lat, pb.Lon, ref MapX, ref MapY);
						// A start-point breadcrumb begins a new line ID, so separate path segments
						// are not joined; other nodes continue the current line.
						if (pb.IsStartPoint)
						{
							m_lastLineIDRecorded = m_mapView.tpsGetNextLinearID(1);
						}
						m_mapView.tpsAddMapLinearNode(1, -1, MapX, MapY, 0.0, "Path", m_lastLineIDRecorded);
						m_lastPathIndexRecorded = i;
					}
				}
			}
		}

		private void CheckOverlayVisibility()
		{
			foreach (SiteMap mapFile in m_currentSiteEventHeader.Site.SiteMaps)
			{
				if (mapFile.IsAvailable)
				{
					m_mapView.tpsSetOverlayVisible(mapFile.CurrentOverlayIndex, mapFile.IsActive);
				}
			}
		}

		private void m_mapView_MapClickSet(int iPtId, double X, double Y, int iOver, string strCode, bool bIsMulti, int iLinearID)
		{
		}

		/// <summary>
		/// Last map centre seen and last GPS marker position in map units; zero means not yet set.
		/// </summary>
		private double oldMapCenterX = 0.0;
		private double oldMapCenterY = 0.0;
		private double oldGPSX = 0.0;
		private double oldGPSY = 0.0;

		/// <summary>
		/// Zoom buttons adjust the view and the offset counter, then put the GPS marker back at its
		/// last known position if one was recorded.
		/// </summary>
		private void m_MapBar_FieldClicked(object sender, FieldClickedEventArgs e)
		{
			int zoom_level = 12 - m_zoom_offset_level;

			switch (e.Field.Name.ToLower())
			{
				case "btn_zoomin":
					m_mapView.tpsZoomIn();

					// Zooming in raises the offset while the level is above 0; from offset 0 the
					// level goes from 12 to 11. Zooming out lowers the offset while the level is
					// below 30, and above 30 the offset is set to -18 (level 30).
					if (zoom_level > 0)
					{
						m_zoom_offset_level += 1;
					}
					else if (m_zoom_offset_level < 0)
					{
						m_zoom_offset_level = 12;
					}

					if (oldGPSX != 0 && oldGPSY != 0)
					{
						m_mapView.tpsSetGPS(oldGPSX, oldGPSY);
					}

					break;
				case "btn_zoomout":
					m_mapView.tpsZoomOut();

					if (zoom_level < 30)
					{
						m_zoom_offset_level -= 1;
					}
					else if (zoom_level > 30)
					{
						m_zoom_offset_level = -18;
					}

					if (oldGPSX != 0 && oldGPSY != 0)
					{
						m_mapView.tpsSetGPS(oldGPSX, oldGPSY);
					}

					break;
				case "btn_toggleannotate":
					break;
			}
		}

		double PrevLat;
		double PrevLon;


		bool scanstate_paused = true;
		private double Lat;
		private double Lon;
		/// <summary>
		/// Runs every 2 seconds while the screen is active: extends the path, updates the GPS
		/// marker and watches for a user pause of an integrated scan.
		/// </summary>
		private void m_tmrGPSMap_Tick(object sender, EventArgs e)
		{
			PlotCurrentPath(false);

			if (PositionService.IsPositionValid)
			{
				Lat = PositionService.Lat;
				Lon = PositionService.Lon;

				// The marker moves when the fix is floating or fixed, or when the position moved
				// more than 2 from the last accepted one; otherwise the previous position stays.
				if (PositionService.IsFloatingOrFixed || PositionService.CalcDistance(PrevLat, PrevLon, Lat, Lon) > 2)
				{
					double MapX = 0.0;
					double MapY = 0.0;

					PrevLat = Lat;
					PrevLon = Lon;

					FastMapService.TransformFromWGS84(PositionService.Lat, PositionService.Lon, ref MapX, ref MapY);

					m_mapView.tpsSetGPS(MapX, MapY);

					oldGPSX = MapX;
					oldGPSY = MapY;

					// Centring on GPS is switched on whenever a new position is accepted.
					if (!(m_mapView.tps_bCentreOnGPS))
					{
						m_mapView.tps_bCentreOnGPS = true;
					}
				}
				else
				{
					// Without a new position, the last marker is set again only when the map
					// centre has changed on both axes since the last check.
					double chkMapCenterX = 0.0;
					double chkMapCenterY = 0.0;

					m_mapView.tpsGetMapCentre(ref chkMapCenterX, ref chkMapCenterY);

					if (chkMapCenterX != oldMapCenterX && chkMapCenterY != oldMapCenterY)
					{
						m_mapView.tpsSetGPS(oldGPSX, oldGPSY);
						oldMapCenterX = chkMapCenterX;
						oldMapCenterY = chkMapCenterY;
					}
				}
			}
			else if (m_mapView.tps_bCentreOnGPS)
			{
				// With no valid position, centring on GPS is turned off.
				m_mapView.tps_bCentreOnGPS = false;
			}

			// BEGIN TEST SITE COORDINATES
			if (FIDService.OperatorNameFirst.Equals("DE", StringComparison.InvariantCultureIgnoreCase) && FIDService.OperatorNameLast.Equals("BUG", StringComparison.InvariantCultureIgnoreCase))
			{
				// For one hard-coded operator name, sites whose names start with any of four
				// prefixes get a fixed marker position set on every tick, which overrides the live
				// GPS result above.
				if (m_currentSiteEventHeader.Site.Name.ToUpper().StartsWith("WALWGS84"))
				{
					double MapX = 0.0;
					double MapY = 0.0;
					double Lat = 42.405167;
					double Lon = -71.276448;
					FastMapService.TransformFromWGS84(Lat, Lon, ref MapX, ref MapY);
					m_mapView.tpsSetGPS(MapX, MapY);
					if (!(m_mapView.tps_bCentreOnGPS))
					{
						m_mapView.tps_bCentreOnGPS = true;
					}
				}
				if (m_currentSiteEventHeader.Site.Name.ToUpper().StartsWith("FRANKLIN"))
				{
					double MapX = 0.0;
					double MapY = 0.0;
					double Lat = 39.839535;
					double Lon = -83.113654;
					FastMapService.TransformFromWGS84(Lat, Lon, ref MapX, ref MapY);
					m_mapView.tpsSetGPS(MapX, MapY);
					if (!(m_mapView.tps_bCentreOnGPS))
					{
						m_mapView.tps_bCentreOnGPS = true;
					}
				}
				if (m_currentSiteEventHeader.Site.Name.ToUpper().StartsWith("FOURHILLS"))
				{
					double MapX = 0.0;
					double MapY = 0.0;
					double Lat = 42.727816;
					double Lon = -71.521769;
					FastMapService.TransformFromWGS84(Lat, Lon, ref MapX, ref MapY);
					m_mapView.tpsSetGPS(MapX, MapY);
					if (!(m_mapView.tps_bCentreOnGPS))
					{
						m_mapView.tps_bCentreOnGPS = true;
					}
				}
				if (m_currentSiteEventHeader.Site.Name.ToUpper().StartsWith("WESTMINSTER"))
				{
					double MapX = 0.0;
					double MapY = 0.0;
					double Lat = 39.8981556;
					double Lon = -105.1138222;
					FastMapService.TransformFromWGS84(Lat, Lon, ref MapX, ref MapY);
					m_mapView.tpsSetGPS(MapX, MapY);
					if (!(m_mapView.tps_bCentreOnGPS))
					{
						m_mapView.tps_bCentreOnGPS = true;
					}
				}
			}
			// END TEST SITE COORDINATES

			//pausing an integrated scan

			FIDService fid_svc = (FIDService)(Norlanor.NorlanorCore.Instance.GetPlugIn("FIDService"));

			// The screen switches to the "ScanPaused" state only when the pause flag turns on
			// during an integrated scan. The flag starts as true, so a scan that is already paused
			// when the timer starts does not trigger it.
			if (FIDService.CurrentScan != null && FIDService.CurrentScan.SiteEventHeader != null
				 && FIDService.CurrentScan.SiteEventHeader.UseIntegrated && fid_svc.UserPausedIntegratedScan && !scanstate_paused)
			{
				scanstate_paused = true;
				this.SetState("ScanPaused");
			}

			scanstate_paused = fid_svc.UserPausedIntegratedScan;
		}


		/// <summary>
		/// Starts the GPS timer and the animation, and starts a new background thread unless one is
		/// still recorded.
		/// </summary>
		protected override void OnActivated(EventArgs e)
		{
			base.OnActivated(e);

			try
			{
				if (m_tmrGPSMap != null)
				{
					m_tmrGPSMap.Enabled = true;
				}
			}
			catch (Exception)
			{
			}

			m_working = true;
			m_AnimationTimer.Enabled = true;

			if (m_workThread == null)
			{
				m_cancel = false;
				m_workThread = new System.Threading.Thread(new System.Threading.ThreadStart(DoWork));
				m_workThread.IsBackground = true;
				m_workThread.Name = this.GetType().FullName + "_DoWork";
				m_workThread.Start();
			}
		}

		/// <summary>
		/// Stops the GPS timer, saves the zoom level only if it changed, stops the animation and
		/// signals the thread to end.
		/// </summary>
		protected override void OnDeactivate(EventArgs e)
		{
			base.OnDeactivate(e);

			try
			{
				if (m_tmrGPSMap != null)
				{
					m_tmrGPSMap.Enabled = false;
				}
			}
			catch (Exception)
			{
			}

			if ((12 - m_zoom_offset_level) != UserSettingsService.Settings.Map_ZoomLevel)
			{
				UserSettingsService.Settings.Map_ZoomLevel = 12 - m_zoom_offset_level;
				UserSettingsService.Save();
			}

			m_AnimationTimer.Enabled = false;
			m_animationSequence = 0;
			// The thread sees the cancel flag within about one second and then clears IsWorking.
			// Dropping the reference lets the next activation start a new thread.
			m_cancel = true;
			m_workThread = null;

			GC.Collect();
		}

		/// <summary>
		/// Without streaming corrections the sequence is 0. Otherwise it advances and is kept in
		/// the band for the signal value: 1-3 for 0, 4-6 for 1, up to 13-15 for 4. A floating or
		/// fixed fix selects the single frame 20 plus the signal value, for example 22 for signal
		/// 1.
		/// </summary>
		private void m_AnimationTimer_Tick(object sender, EventArgs e)
		{
			if (!PositionService.StreamingCorrections)
			{
				m_animationSequence = 0;
				return;
			}

			// The increment comes first, so with signal 2 the frames run 7, 8, 9, then 10 falls
			// outside the band and resets to 7.
			m_animationSequence += 1;

			switch (PositionService.GPSSignal)
			{
				case -1:
					m_animationSequence = -1;
					break;
				case 0:
					if (PositionService.IsFloatingOrFixed)
					{
						m_animationSequence = 21;
					}
					else if (m_animationSequence < 1 || m_animationSequence > 3)
					{
						m_animationSequence = 1;
					}
					break;
				case 1:
					if (PositionService.IsFloatingOrFixed)
					{
						m_animationSequence = 22;
					}
					else if (m_animationSequence < 4 || m_animationSequence > 6)
					{
						m_animationSequence = 4;
					}
					break;
				case 2:
					if (PositionService.IsFloatingOrFixed)
					{
						m_animationSequence = 23;
					}
					else if (m_animationSequence < 7 || m_animationSequence > 9)
					{
						m_animationSequence = 7;
					}
					break;
				case 3:
					if (PositionService.IsFloatingOrFixed)
					{
						m_animationSequence = 24;
					}
					else if (m_animationSequence < 10 || m_animationSequence > 12)
					{
						m_animationSequence = 10;
					}
					break;
				case 4:
					if (PositionService.IsFloatingOrFixed)
					{
						m_animationSequence = 25;
					}
					else if (m_animationSequence < 13 || m_animationSequence > 15)
					{
						m_animationSequence = 13;
					}
					break;
				default:
					m_animationSequence = -1;
					break;
			}

			// Once IsWorking is false the sequence returns to 0 and the timer turns itself off;
			// the header is still refreshed on this last tick.
			if (!(m_working))
			{
				m_animationSequence = 0;
				m_AnimationTimer.Enabled = false;
			}

			if (m_gps_Header != null)
			{
				m_gps_Header.Refresh();
			}
		}

		/// <summary>
		/// Keeps the screen in the working state until Cancel is set, polling once a second.
		/// </summary>
		protected virtual void DoWork()
		{
			while (!(this.Cancel))
			{
				System.Threading.Thread.Sleep(1000);
			}
			m_working = false;
		}

		public int AnimationSequence
		{
			get { return m_animationSequence; }
		}

		public int AnimationLength
		{
			get { return m_animationLength; }
			set { m_animationLength = value; }
		}
		public int AnimationInterval
		{
			get { return m_AnimationTimer.Interval; }
			set { m_AnimationTimer.Interval = value; }
		}
		public bool IsWorking
		{
			get { return m_working; }
			set { m_working = value; }
		}
		protected bool Cancel
		{
			get { return m_cancel; }
		}
		public bool PauseWhenComplete
		{
			get { return m_pauseWhenComplete; }
			set { m_pauseWhenComplete = value; }
		}
		public bool HasError
		{
			get { return m_hasError; }
			set { m_hasError = value; }
		}
	}
}

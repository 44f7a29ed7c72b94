/*
 * Shows a popup bubble over a dimmed copy of the screen while work runs on a background thread.
 * InitializeData captures the primary screen, darkens it and paints a rounded, bordered bubble
 * into a cached bitmap. It then fits a panel, which holds the blueprint controls, into the
 * bubble's interior, and painting afterwards only draws that bitmap. Activation starts a UI timer
 * and, for the first activation only, a thread running DoWork; the thread clears the working flag
 * once Cancel is true. The timer tick uses that flag and the position service's correction and
 * signal state to step a frame number, exposed as AnimationSequence.
 */
namespace SiteFID_Monitor
{
	using System;
	using System.Drawing;
	using System.Windows.Forms;
	using System.Threading;

	using Norlanor;
	using Norlanor.Forms;

	/// <summary>
	/// Base popup that draws a bubble over the dimmed screen, runs a background job and animates the GPS signal status.
	/// </summary>
	public class PopUp_BaseWithAnimations : Norlanor.Forms.NorlanorPopUp, IExtendedAttributeSupporter
	{
		/// <summary>
		/// Multiplier for every bubble dimension in InitializeData; being static, a change affects
		/// all popups initialised afterwards. With 2, the rounding is 16, the border 6 and the
		/// corner radii 22 and 10.
		/// </summary>
		protected internal static int s_scaleFactor = 2;

		public PopUp_BaseWithAnimations(string BlueprintFilePath)
			:base(BlueprintFilePath)
		{
			// Assigning through the property subscribes m_AnimationTimer_Tick, so the timer is
			// wired from construction but stays disabled until OnActivated; it ticks every 200 ms.
			m_AnimationTimer = new System.Windows.Forms.Timer();
			m_AnimationTimer.Interval=200;
			m_animationLength=3;
		}

		protected override void Dispose( bool disposing )
		{
			// The base is disposed first, then the cached background and the three brushes;
			// nulling each field lets a second Dispose call skip it.
			base.Dispose (disposing);

			if (disposing)
			{
				if( m_bmpBuffer != null )
				{
					m_bmpBuffer.Dispose(); 
					m_bmpBuffer=null;
				}

				if( m_brBorder != null )
				{
					m_brBorder.Dispose();
					m_brBorder = null;
				}

				if( m_brBorderHiLite != null )
				{
					m_brBorderHiLite.Dispose();
					m_brBorderHiLite = null;
				}

				if( m_brInterior != null )
				{
					m_brInterior.Dispose();
					m_brInterior = null;
				}
			}
		}

        protected override void InitializeControls()
        {
            base.InitializeControls();
    
            // The panel is created only once, so repeated initialisation reuses it.
            if ( m_Panel == null )
            {
                m_Panel = new Panel();
                m_Panel.Parent = this;
            }
    
            // Blueprint controls placed directly on the form are moved onto the panel, so they sit
            // inside the bubble once InitializeData sizes the panel; controls nested in another
            // container keep their parent.
            foreach (Control ctlCurrent in this.m_BlueprintControls)
            {
                if ( ReferenceEquals( ctlCurrent.Parent, this ) )
                {
                    ctlCurrent.Parent = null;
                    ctlCurrent.Parent = m_Panel;
                }
            }
        }
    
		protected override void InitializeData()
		{
			base.InitializeData();
			// The cast throws if dp_Body holds another type; a null result only disables the
			// header refresh in the timer tick.
			m_gps_Header=(UIPanel)GetExtendedAttribute("dp_Body");

			m_brBorder.Color = ThemeManager.CurrentTheme.GetColor("Bubble.BorderColor");
			m_brInterior.Color = ThemeManager.CurrentTheme.GetColor("Bubble.BackColor");
			m_brBorderHiLite.Color = Color.WhiteSmoke; 

			// Releasing any earlier buffer keeps repeated initialisation from piling up
			// screen-sized bitmaps.
			if( m_bmpBuffer != null )
			{
				m_bmpBuffer.Dispose();
				m_bmpBuffer = null;
			}

			m_bmpBuffer = new Bitmap( Screen.PrimaryScreen.Bounds.Width, Screen.PrimaryScreen.Bounds.Height );
			Graphics gfxBuffer = Graphics.FromImage( m_bmpBuffer );

			Bitmap captureOfCurrentScreen = null;
			// The buffer starts as a copy of what the primary screen shows now, so the popup
			// appears over the current display.
			captureOfCurrentScreen = NorlanorDraw.CaptureScreen( Screen.PrimaryScreen.Bounds );
			gfxBuffer.DrawImage(captureOfCurrentScreen, 0, 0);
			captureOfCurrentScreen.Dispose();
			captureOfCurrentScreen = null;

			// A screen-sized solid black bitmap blended at alpha 180 darkens the captured screen
			// behind the bubble.
			Bitmap overlayTranslucent = new Bitmap( Screen.PrimaryScreen.Bounds.Width, Screen.PrimaryScreen.Bounds.Height );
			Graphics gfxTranslucent = Graphics.FromImage( overlayTranslucent );
			gfxTranslucent.Clear( Color.Black );
			gfxTranslucent.Dispose();
			gfxTranslucent = null;
			NorlanorDraw.DrawImageAlpha( gfxBuffer, overlayTranslucent, 180, 0, 0 );
			overlayTranslucent.Dispose();
			overlayTranslucent = null;

			int RoundingFactor = 8*s_scaleFactor;
			int BorderWidth = 3*s_scaleFactor;

			int Width = 0;
			int Height = 0;
			int Left = 0;
			int Top = 0;
			// The interior is the configured size, scaled and centred. Example with scale 2 and
			// config 100×50 on a 480×640 screen: interior 200×100 at (140,270); inner border
			// 212×112 at (134,264); outer 244×144 at (118,248); highlight 246×146 at (116,246).
			Width = (m_configWidth*s_scaleFactor);
			Height = (m_configHeight*s_scaleFactor);
			Left = (Screen.PrimaryScreen.Bounds.Width - Width)/2;
			Top = (Screen.PrimaryScreen.Bounds.Height - Height)/2;
			m_rectInterior = new Rectangle(Left, Top, Width, Height );
			m_rectBorderInner = new Rectangle( Left - BorderWidth, Top - BorderWidth, Width + (BorderWidth*2), Height + (BorderWidth*2) );
			m_rectBorderOuter = new Rectangle( Left - BorderWidth - RoundingFactor, Top - BorderWidth - RoundingFactor, Width + (BorderWidth*2) + (RoundingFactor*2), Height + (BorderWidth*2) + (RoundingFactor*2) );
			// The highlight moves up and left by the scale factor but grows by it only once. Its
			// right and bottom edges therefore match the outer rectangle's (362 and 392 in the
			// example), so it shows only along the top and left.
			m_rectBorderHiLite = new Rectangle( Left - BorderWidth - RoundingFactor - s_scaleFactor, Top - BorderWidth - RoundingFactor - s_scaleFactor, Width + (BorderWidth*2) + (RoundingFactor*2) + s_scaleFactor, Height + (BorderWidth*2) + (RoundingFactor*2) + s_scaleFactor );
			
			// Order matters because each fill covers the previous one: highlight edge, then the
			// border-colour ring, then interior colour from the inner border rectangle inward.
			NorlanorDraw.FillRoundedRectangle( gfxBuffer, m_brBorderHiLite, m_rectBorderHiLite, (11*s_scaleFactor) );
			NorlanorDraw.FillRoundedRectangle( gfxBuffer, m_brBorder, m_rectBorderOuter, (11*s_scaleFactor) );
			NorlanorDraw.FillRoundedRectangle( gfxBuffer, m_brInterior, m_rectBorderInner, (5*s_scaleFactor) );
			gfxBuffer.Dispose();
			gfxBuffer = null;

			// Fit the panel to the bubble interior
			m_Panel.Bounds = m_rectInterior;
			// Matching the panel to the interior brush blends it into the BorderWidth-wide band of
			// interior colour drawn around it.
			m_Panel.BackColor = m_brInterior.Color;

			// The next background paint consumes this flag, so the sound plays once per
			// initialisation.
			m_PlayPopUpSound = true;
		}
		
		/// <summary>
		/// Draws the cached popup background and plays the popup sound once.
		/// </summary>
		/// <param name="e"></param>
		protected override void OnPaintBackground( PaintEventArgs e )
		{
			// Everything behind the controls comes from the buffer built in InitializeData, which
			// must have run before the first paint.
			e.Graphics.DrawImage( m_bmpBuffer, 0,0 );

			if( m_PlayPopUpSound == true )
			{
				NorlanorCore.Instance.DeviceManager.AUDIO_PlayWav("\\Windows\\infbeg.wav");
				m_PlayPopUpSound=false;
			}
		}

 		protected override void OnActivated( EventArgs e )
 		{
 			base.OnActivated( e );
			// Marks work as running. DoWork clears it when it ends, and the timer tick then stops
			// itself.
			m_working = true;

			m_AnimationTimer.Enabled =true;

			// Only the first activation starts the worker; later ones only re-enable the timer. As
			// a background thread it does not keep the process alive.
			if( m_workThread == null )
			{
				m_workThread = new Thread( new ThreadStart(DoWork) );
				m_workThread.IsBackground = true;
				m_workThread.Name = GetType().FullName + "_DoWork";

				m_workThread.Start();
			}
		}

        protected override void OnDeactivate(System.EventArgs e)
		{
			base.OnDeactivate( e );
			// Stopping the timer and zeroing the frame freezes the animation while the popup is
			// inactive.
			m_AnimationTimer.Enabled = false;
			m_animationSequence=0;
		}


		private System.Windows.Forms.Timer withEventsField_m_AnimationTimer;
		private System.Windows.Forms.Timer m_AnimationTimer
		{
			get
			{
				return withEventsField_m_AnimationTimer;
			}
			set
			{
				if (withEventsField_m_AnimationTimer != null)
				{
					withEventsField_m_AnimationTimer.Tick -= new EventHandler(m_AnimationTimer_Tick);
				}
				withEventsField_m_AnimationTimer = value;
				if (withEventsField_m_AnimationTimer != null)
				{
					withEventsField_m_AnimationTimer.Tick += new EventHandler(m_AnimationTimer_Tick);
				}
			}
		}
		/// <summary>
		/// Runs on the UI thread. Without streaming corrections the frame becomes 0 and the handler
		/// returns before the working check and the header refresh. Otherwise the frame is
		/// incremented and then clamped into the current level's range, so it cycles through three
		/// frames: at level 1 it goes 4, 5, 6, and then 7 falls outside 4–6 and resets to 4. A
		/// floating or fixed solution pins one frame, 21–25 by level.
		/// </summary>
		private void m_AnimationTimer_Tick(object sender, EventArgs e)
		{
            if (!PositionService.StreamingCorrections)
			{
				m_animationSequence = 0;
				return;
			}

            m_animationSequence++;


            // A level change restarts the cycle. Frame 2 at level 0 increments to 3; if the level
            // is now 2, that lies outside 7–9, so the frame becomes 7.
            switch (PositionService.GPSSignal)
			{
				// NMEA not receiving correction data
				case -1:
					m_animationSequence = -1;
					break;

				// no signal
				case 0:
                    if (PositionService.IsFloatingOrFixed)
						m_animationSequence = 21; 
					else
						if( m_animationSequence < 1 || m_animationSequence > 3 )
						m_animationSequence = 1;

					break;

				// weak signal
				case 1:
                    if (PositionService.IsFloatingOrFixed)
				        m_animationSequence = 22;
				    else
                        if (m_animationSequence < 4 || m_animationSequence > 6)
						    m_animationSequence = 4; 
					break;

				// ok signal
				case 2:
                    if (PositionService.IsFloatingOrFixed)
						m_animationSequence = 23; 
					else 
						if( m_animationSequence < 7 || m_animationSequence > 9 )
						m_animationSequence = 7;
					break;

				// good signal
				case 3:
                    if (PositionService.IsFloatingOrFixed)
				        m_animationSequence = 24;
				    else
					if( m_animationSequence < 10 || m_animationSequence > 12 )
						m_animationSequence = 10;
					break;

				// best 
				case 4:
                    if (PositionService.IsFloatingOrFixed)
				        m_animationSequence = 25;
				    else
					if( m_animationSequence < 13 || m_animationSequence > 15 )
						m_animationSequence = 13;
					break;

				default:
					m_animationSequence = -1;
					break;
			}

			// Once DoWork has finished, the frame resets and the timer disables itself;
			// OnActivated sets the flag and the timer again.
			if( m_working == false )
			{
				m_animationSequence = 0;
				m_AnimationTimer.Enabled = false;
			}

			// Refresh controls that can be dynamic.
			if( m_gps_Header != null )
				m_gps_Header.Refresh();
		}

		/// <summary>
		/// This default polls Cancel once a second on the worker thread. Clearing m_working at the
		/// end is what makes the next tick stop the timer.
		/// </summary>
		protected virtual void DoWork()
		{
			while( Cancel == false )
			{
				Thread.Sleep(1000);
			}

			m_working = false;
		}

		/// <summary>
		/// Frame number set by the tick handler: 0 when idle or without corrections, and -1 for no
		/// correction data or an unknown level.
		/// </summary>
		public int AnimationSequence
		{
			get
			{
				return m_animationSequence;
			}
		}

		/// <summary>
		/// Set to 3 in the constructor; this class only stores and returns it.
		/// </summary>
		public int AnimationLength
		{
			get
			{
				return m_animationLength;
			}
			set
			{
				m_animationLength=value;
			}
		}

		/// <summary>
		/// Reads and writes the timer interval in milliseconds, 200 by default.
		/// </summary>
		public int AnimationInterval
		{
			get
			{
				return m_AnimationTimer.Interval;
			}
			set
			{
				m_AnimationTimer.Interval=value;
			}
		}

		public bool IsWorking
		{
			get
			{
				return m_working;
			}
			set
			{
				m_working = value;
			}
		}
		/// <summary>
		/// Read-only here; the DoWork loop and overriding work code poll it to stop.
		/// </summary>
		protected bool Cancel
		{
			get
			{
				return m_cancel;
			}
		}
		public bool PauseWhenComplete
		{
			get
			{
				return m_pauseWhenComplete;
			}
			set
			{
				m_pauseWhenComplete=value;
			}
		}
		public bool HasError
		{
			get
			{
				return m_hasError;
			}
			set
			{
				m_hasError=value;
			}
		}

		#region Private Member Variables
		private System.Drawing.Bitmap m_bmpBuffer;
		private System.Drawing.SolidBrush m_brBorder = new SolidBrush( Color.Goldenrod );
		private System.Drawing.SolidBrush m_brBorderHiLite = new SolidBrush( Color.White );
		private System.Drawing.SolidBrush m_brInterior = new SolidBrush( Color.CornflowerBlue );
		private System.Drawing.Rectangle m_rectBorderHiLite;
		private System.Drawing.Rectangle m_rectBorderOuter;
		private System.Drawing.Rectangle m_rectBorderInner;
		private System.Drawing.Rectangle m_rectInterior;
		private Panel m_Panel;
		private bool m_PlayPopUpSound;

		private int m_animationSequence;
		private int m_animationLength;
		private Thread m_workThread;
		private bool m_working;
		private bool m_cancel;

		private bool m_hasError;
		private bool m_pauseWhenComplete;

		private UIPanel m_gps_Header;
		#endregion
	}
}

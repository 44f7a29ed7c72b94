/*
 * Full-screen warning pop-up that paints a screen capture blended with black as its background and
 * frames the blueprint controls in a centred rounded box. It replays an alarm sound until the
 * integrated scan is resumed or left paused. InitializeControls moves the form's controls into an
 * inner panel, and InitializeData builds the background bitmap and sizes that panel.
 * OnPaintBackground draws the bitmap and plays the opening sound once. A 2 s timer started in the
 * constructor replays the alarm about every 6 s. With AutoTimeout set, it resumes the scan after
 * 15 s; otherwise, within the first 8 s, it switches to ContinueScan when the scan service reports
 * a paused scan with a valid reading.
 */
using System;
using System.Text;
using System.Windows.Forms;
using System.Drawing;
using Norlanor;
using Norlanor.Forms;

namespace SiteFID_Monitor
{
    public class PopUp_Base_StyleWarning : NorlanorPopUp, IExtendedAttributeSupporter
    {
        public PopUp_Base_StyleWarning(string BlueprintFilePath)
            : base(BlueprintFilePath)
        {
            // The timer is enabled before the form is shown, so early ticks may run before
            // OnActivated sets m_FirstTimeDialogWasShown. Until then that field is
            // DateTime.MinValue and the elapsed time is very large.
            scanStatusTimer = new Timer();
            scanStatusTimer.Interval = 2000;
            scanStatusTimer.Enabled = true;
            scanStatusTimer.Tick += new EventHandler(m_ScanStatusTimer_Tick);

            // Directory for CheckAlarmAudio's sound files: the application path plus "audio" and a
            // trailing separator, so a bare file name can be appended.
            m_audioDirectory = NorlanorCore.Instance.EnvironmentManager.AppPath + "audio" + System.IO.Path.DirectorySeparatorChar;
        }


        /// <summary>
        /// Multiplies the configured size and every border measure in InitializeData; at 2 the
        /// frame band is 16 px wide with a 6 px gap inside it.
        /// </summary>
        protected internal static int s_scaleFactor = 2;

        #region private variables

        private Bitmap m_bmpBuffer;

        private SolidBrush m_brBorder = new SolidBrush(Color.Red);
        private SolidBrush m_brBorderHiLite = new SolidBrush(Color.White);
        private SolidBrush m_brInterior = new SolidBrush(Color.CornflowerBlue);

        private Rectangle m_rectBorderHiLite;
        private Rectangle m_rectBorderOuter;
        private Rectangle m_rectBorderInner;
        private Rectangle m_rectInterior;

        private Panel m_Panel;

        /// <summary>
        /// Set at the end of InitializeData and cleared on the first background paint, so the
        /// opening sound plays once per initialization.
        /// </summary>
        private bool m_PlayPopUpSound = false;

        /// <summary>
        /// Overwritten from the scan service on each tick that reaches the paused-scan check.
        /// </summary>
        private bool scanstate_paused = true;

        private Timer scanStatusTimer;

        private bool m_AutoTimeout;

        /// <summary>
        /// Start of both timeout windows: 15 s for AutoTimeout and 8 s for the paused-scan check.
        /// </summary>
        private DateTime m_FirstTimeDialogWasShown;
        /// <summary>
        /// Defaults to DateTime.MinValue, so the first CheckAlarmAudio call plays immediately.
        /// </summary>
        private DateTime m_lastAlarmPlayTime;
        private UIPanel m_actionBar;
        private string m_audioDirectory;

        #endregion

        /// <summary>
        /// Only these two button names act; clicks on any other action-bar field fall through the
        /// switch.
        /// </summary>
        private void m_actionBar_FieldClicked(object sender, FieldClickedEventArgs e)
        {
            switch (e.Field.Name)
            {
                case "btn_ContinueScan":
                    FIDService.IntegratedScanInitiated = true;
                    break;
                case "btn_RemainPaused":
                    FIDService.IntegratedScanInitiated = false;
                    break;
            }
        }

        protected override void OnActivated(EventArgs e)
        {
            base.OnActivated(e);
            
            // A failing title lookup is logged as an error and swallowed, so activation continues.
            try
            {
                this.Text = Norlanor.CultureManager.GetString(this.TextRK);
                LoggingService.Log('I', "NorlanorScreen: PopUp_Base_StyleWarning " + this.Text);
            }
            catch (Exception exc)
            {
                LoggingService.Log('E', "Encountered exception: PopUp_Base_StyleWarning " + exc.Message);
            }

            // Stamped after the try/catch, so the timeout windows start at activation even when
            // the title lookup threw.
            m_FirstTimeDialogWasShown = System.DateTime.Now;
        }


        public bool AutoTimeout
        {
            get { return m_AutoTimeout; }
            set { m_AutoTimeout = value; }
        }

        /// <summary>
        /// With ticks every 2 s and AutoTimeout set, the first tick past 15 s lands about 16 s
        /// after activation. AutoTimeout is cleared before the resume so that it runs only once;
        /// later ticks then fall to the 8 s check, which has already expired.
        /// </summary>
        private void m_ScanStatusTimer_Tick(object sender, EventArgs e)
        {
            CheckAlarmAudio();

            TimeSpan diff = DateTime.Now.Subtract(m_FirstTimeDialogWasShown);

            if (AutoTimeout == true)
            {
                if (diff.TotalSeconds > 15) // A large number = never, a small number = immediate resume
                {
                    AutoTimeout = false;

                    FIDService.IntegratedScanInitiated = true;

                    this.SetState("ContinueScan");

                    return;
                }
            }
            else if (FIDService.IntegratedScanInitiated && diff.TotalSeconds < 8)
            {
                // Reached only while the scan is flagged as initiated and within 8 s of
                // activation. The plug-in's pause flag is read on each tick, and a paused scan
                // with a valid current reading is switched to ContinueScan.
                FIDService fidService = (FIDService)NorlanorCore.Instance.GetPlugIn("FIDService");

                scanstate_paused = fidService.UserPausedIntegratedScan;

                if (fidService.CurrentReading.IsValid)
                {
                    if (scanstate_paused == true)
                    {
                        scanstate_paused = false;

                        FIDService.IntegratedScanInitiated = true;

                        this.SetState("ContinueScan");
                    }
                }
            }
        }

        /// <summary>
        /// Throttles the alarm to one play per 6 s; with 2 s ticks that is about every third tick.
        /// </summary>
        private void CheckAlarmAudio()
        {
            TimeSpan diff = DateTime.Now.Subtract(m_lastAlarmPlayTime);

            if (diff.TotalSeconds >= 6)
            {
                // An operator whose first name is "NO" and last name is "VOL" (case-insensitive,
                // current culture) mutes the device. For anyone else, a volume below 100 percent
                // is raised to 100 and any higher level is left as it is.
                if (FIDService.OperatorNameFirst.Equals("NO", StringComparison.CurrentCultureIgnoreCase) && FIDService.OperatorNameLast.Equals("VOL", StringComparison.CurrentCultureIgnoreCase))
                {
                    NorlanorCore.Instance.DeviceManager.AUDIO_VolumePct = 0;
                }
                else
                {
                    if (NorlanorCore.Instance.DeviceManager.AUDIO_VolumePct < 100)
                    {
                        NorlanorCore.Instance.DeviceManager.AUDIO_VolumePct = 100;
                    }
                }

                string audioFile = null;

                audioFile = "dingdong.wav";

                if (!String.IsNullOrEmpty(audioFile))
                {
                    // The timestamp is taken after the play call, so the 6 s gap counts from when
                    // AUDIO_PlayWav returns.
                    NorlanorCore.Instance.DeviceManager.AUDIO_PlayWav(m_audioDirectory + audioFile);
                    m_lastAlarmPlayTime = DateTime.Now;
                }
            }
        }

        /// <summary>
        /// The bitmap and brushes are set to null after disposal so a repeated call skips them, and
        /// the scan timer's Tick handler is detached.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            base.Dispose(disposing);

            if (disposing)
            {
                if (m_bmpBuffer != null)
                {
                    m_bmpBuffer.Dispose();
                    m_bmpBuffer = null;
                }

                if (m_brBorder != null)
                {
                    m_brBorder.Dispose();
                    m_brBorder = null;
                }

                if (m_brBorderHiLite != null)
                {
                    m_brBorderHiLite.Dispose();
                    m_brBorderHiLite = null;
                }

                if (m_brInterior != null)
                {
                    m_brInterior.Dispose();
                    m_brInterior = null;
                }

                if (scanStatusTimer != null)
                    scanStatusTimer.Tick -= new EventHandler(m_ScanStatusTimer_Tick);
            }
        }

        protected override void InitializeControls()
        {
            base.InitializeControls();


            // Created only once; repeated initialization reuses the same panel.
            if (m_Panel == null)
            {
                m_Panel = new Panel();
                m_Panel.Parent = this;
            }

            // Every blueprint control parented directly to the form moves into m_Panel, so its
            // position becomes relative to the panel, which InitializeData places over the
            // interior rectangle. Controls nested in other containers keep their parents.
            foreach (Control ctrl in m_BlueprintControls)
            {
                if (ReferenceEquals(ctrl.Parent, this))
                {
                    // Reassign the parent
                    ctrl.Parent = null;
                    ctrl.Parent = m_Panel;
                }
            }
        }

        protected override void InitializeData()
        {
            base.InitializeData();

            // Extended attributes
            m_actionBar = (UIPanel)this.GetExtendedAttribute("dp_Action");

            // Null when the blueprint has no dp_Action attribute; in that case no button handler
            // is attached.
            if (m_actionBar != null)
                m_actionBar.FieldClicked += new UIPanel.FieldClickedEventHandler(m_actionBar_FieldClicked);


            m_brBorder.Color = ThemeManager.CurrentTheme.GetColor("alternate.forecolor.negative");

            m_brInterior.Color = ThemeManager.CurrentTheme.GetColor("Bubble.BackColor");

            m_brBorderHiLite.Color = Color.WhiteSmoke;

            // Disposes any earlier buffer first, so re-initialization does not keep the previous
            // screen-sized bitmap alive.
            if (m_bmpBuffer != null)
            {
                m_bmpBuffer.Dispose();
                m_bmpBuffer = null;
            }

            m_bmpBuffer = new Bitmap(Screen.PrimaryScreen.Bounds.Width, Screen.PrimaryScreen.Bounds.Height);

            Graphics g = Graphics.FromImage(m_bmpBuffer);

            Bitmap bmpScreenCapture = null;
            // The buffer holds the screen as captured here and is not refreshed afterwards.
            bmpScreenCapture = NorlanorDraw.CaptureScreen(Screen.PrimaryScreen.Bounds);
            g.DrawImage(bmpScreenCapture, 0, 0);
            bmpScreenCapture.Dispose();
            bmpScreenCapture = null;

            Bitmap bmp = new Bitmap(Screen.PrimaryScreen.Bounds.Width, Screen.PrimaryScreen.Bounds.Height);
            Graphics gd;
            gd = Graphics.FromImage(bmp);
            gd.Clear(Color.Black);
            gd.Dispose();
            gd = null;

            // A screen-sized black bitmap is drawn over the capture through DrawImageAlpha with
            // 180, blending the whole background toward black.
            NorlanorDraw.DrawImageAlpha(g, bmp, 180, 0, 0);
            bmp.Dispose();
            bmp = null;

            // At the default scale of 2, border_WH is 16 and border_POP is 6.
            int border_WH = (8 * s_scaleFactor);
            int border_POP = (3 * s_scaleFactor);

            int w;
            int h;
            int x;
            int y;

            w = 0;
            h = 0;

            x = 0;
            y = 0;

            w = m_configWidth * s_scaleFactor;
            h = m_configHeight * s_scaleFactor;


            // Centres the interior box. Example: a 200×100 configuration on a 480×640 screen gives
            // w=400 and h=200, so x=(480-400)/2=40 and y=(640-200)/2=220. An odd difference loses
            // its half pixel to integer division.
            x = (Screen.PrimaryScreen.Bounds.Width - w) / 2;
            y = (Screen.PrimaryScreen.Bounds.Height - h) / 2;

            m_rectInterior = new Rectangle(x, y, w, h);
            // Each rectangle grows outward from the interior. With the example above, the inner
            // rectangle is (34,214,412,212) and the outer is (18,198,444,244).
            m_rectBorderInner = new Rectangle(x - border_POP, y - border_POP, w + border_POP * 2, h + border_POP * 2);
            m_rectBorderOuter = new Rectangle(x - border_POP - border_WH, y - border_POP - border_WH, w + border_POP * 2 + border_WH * 2, h + border_POP * 2 + border_WH * 2);
            // The highlight starts one more scale step up and left but adds only one step to its
            // width and height, giving (16,196,446,246). Its right and bottom edges therefore
            // coincide with the outer rectangle, and the highlight shows only along the top and
            // left.
            m_rectBorderHiLite = new Rectangle(x - border_POP - border_WH - s_scaleFactor, y - border_POP - border_WH - s_scaleFactor, w + border_POP * 2 + border_WH * 2 + s_scaleFactor, h + border_POP * 2 + border_WH * 2 + s_scaleFactor);

            // Drawing order matters: highlight first, then the border colour over it, then the
            // interior fill on the inner rectangle. This leaves a 6 px band of interior colour
            // around the panel.
            NorlanorDraw.FillRoundedRectangle(g, m_brBorderHiLite, m_rectBorderHiLite, (9 + 2) * s_scaleFactor);
            NorlanorDraw.FillRoundedRectangle(g, m_brBorder, m_rectBorderOuter, (9 + 2) * s_scaleFactor);
            NorlanorDraw.FillRoundedRectangle(g, m_brInterior, m_rectBorderInner, 5 * s_scaleFactor);

            g.Dispose();
            g = null;

            // reset controls and layout

            m_Panel.Bounds = m_rectInterior;
            // The panel takes the interior colour so it merges with the inner fill drawn on the
            // bitmap.
            m_Panel.BackColor = m_brInterior.Color;

            m_PlayPopUpSound = true;
        }

        /// <summary>
        /// Paints the cached bitmap instead of a plain background, so InitializeData must have
        /// built m_bmpBuffer before the first paint.
        /// </summary>
        protected override void OnPaintBackground(System.Windows.Forms.PaintEventArgs e)
        {
            e.Graphics.DrawImage(m_bmpBuffer, 0, 0);

            if (m_PlayPopUpSound)
            {
                NorlanorCore.Instance.DeviceManager.AUDIO_PlayWav(@"\Windows\infbeg.wav");
                m_PlayPopUpSound = false;
            }
        }
    }
}

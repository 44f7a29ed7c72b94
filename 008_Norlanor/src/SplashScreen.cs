/*
 * Shows a borderless full-screen splash form with the app name, artwork and two status lines while
 * the application starts. The constructor fits the form to the screen and starts a two-second
 * timer whose single tick asks NorlanorCore to load the application. OnPaint copies a bitmap built
 * on first paint, then draws the status text that StatusMessage sets.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;

namespace Norlanor
{
	/// <summary>
	/// A class designed to display startup messages until the application
	/// is properly loaded.
	/// </summary>
	public class SplashScreen : Form
	{
		#region Fields

        /// <summary>
        /// Drawn below the header line on each paint; both stay null until StatusMessage is first
        /// called.
        /// </summary>
        string _primaryStatus;
        string _secondaryStatus;

		System.Windows.Forms.Timer _startupTimer;
		/// <summary>
		/// Built once, at the client size of the first paint, and never rebuilt after.
		/// </summary>
		Bitmap _bmpBuffer;
        SolidBrush _statusBrush;
        /// <summary>
        /// Header and line heights in pixels, set in CreateBackBuffer and read by OnPaint to place
        /// the status text below them.
        /// </summary>
        int _headerHeight;
        int _laserWidth;

		private System.ComponentModel.IContainer components = null;
		#endregion

		#region Methods
		/// <summary>
		/// Creates a new <see cref="SplashScreen"/> class.
		/// </summary>
		internal SplashScreen()
		{
			InitializeComponent();
			SuspendLayout();

			Size = new Size(240, 320);
			AutoScaleDimensions = new SizeF(96F, 96F);
			AutoScaleMode = AutoScaleMode.Dpi;
			AutoScroll = false;
			MinimizeBox = false;
			MaximizeBox = false;
			ControlBox = false;
            BackColor = Color.FromArgb(115, 153, 198);
			FormBorderStyle = FormBorderStyle.None;
			WindowState = FormWindowState.Maximized;
			// Windows CE shows a maximized form over the whole screen; X11 without a window
			// manager does not, so the form is also placed there.
			StartPosition = FormStartPosition.Manual;
			Bounds = Screen.PrimaryScreen.Bounds;

            _statusBrush = new SolidBrush(Color.White);

			_startupTimer = new System.Windows.Forms.Timer();
			// Two seconds after construction the tick fires on the UI thread, so loading runs on
			// that thread.
			_startupTimer.Interval = 2000;
			_startupTimer.Tick += new EventHandler(_startupTimer_Tick);
			_startupTimer.Enabled = true;

			ResumeLayout(false);
		}

        /// <summary>
        /// Sets the messages on the status area.
        /// </summary>
        /// <param name="primary">The primary loading message.</param>
        /// <param name="secondary">The secondary loading message.</param>
        internal void StatusMessage(string primary, string secondary)
        {
            _primaryStatus = primary;
            _secondaryStatus = secondary;

            // Refresh repaints at once instead of waiting for the message loop, so text updates
            // while loading is busy.
            Refresh();
        }

		/// <summary>
		/// Left empty because OnPaint covers the client area with the buffer, so no separate
		/// clearing causes flicker.
		/// </summary>
		protected override void OnPaintBackground(PaintEventArgs e)
		{
		}

		protected override void OnPaint(PaintEventArgs e)
		{
			if (_bmpBuffer == null)
				CreateBackBuffer();

			e.Graphics.DrawImage(_bmpBuffer, 0, 0);
            e.Graphics.DrawString(_primaryStatus, this.Font, _statusBrush, (int)(10.0f * NorlanorCore.Instance.EnvironmentManager.ScreenScaleFactor), (_headerHeight + _laserWidth + (int)(10.0f * NorlanorCore.Instance.EnvironmentManager.ScreenScaleFactor)));
            e.Graphics.DrawString(_secondaryStatus, this.Font, _statusBrush, (int)(10.0f * NorlanorCore.Instance.EnvironmentManager.ScreenScaleFactor), (_headerHeight + _laserWidth + (int)(30.0f * NorlanorCore.Instance.EnvironmentManager.ScreenScaleFactor)));
		}

		#region Event Handlers

		private void _startupTimer_Tick(object sender, EventArgs e)
		{			
			// Disabled before loading so the timer cannot tick again while LoadApplication runs.
			_startupTimer.Enabled = false;

			// Start loading the selected application
			NorlanorCore.Instance.LoadApplication();
		}
		#endregion

		private void CreateBackBuffer()
		{
			_bmpBuffer = new Bitmap(ClientRectangle.Width, ClientRectangle.Height);
			using (Graphics g = Graphics.FromImage(_bmpBuffer))
			{
			g.Clear(BackColor);
            // The 480x480 watermark is drawn at the left edge, full size when the client is at
            // least 480 each way, otherwise 240x240: a 240x320 client puts it at y 40, a 640x480
            // client at y 0.
            using (Bitmap frameworkBmp = new Bitmap(Properties.Resources.Obraria_Splash_Watermark_480_480))
            {
                Rectangle destRect;

                if (ClientRectangle.Width >= 480)
                {
                    if (ClientRectangle.Height >= 480)
                    {
                        destRect = new Rectangle(0, (ClientRectangle.Bottom - 480) / 2, 480, 480);
                    }
                    else
                    {
                        // With form width at least 480 the reduced watermark sits on the bottom
                        // edge, e.g. y 160 for a 640x400 client.
                        if (Width >= 480)
                            destRect = new Rectangle(0, ClientRectangle.Bottom - 240, 240, 240);
                        else
                            destRect = new Rectangle(0, (ClientRectangle.Bottom - 240) / 2, 240, 240);
                    }
                }
                else
                {
                    destRect = new Rectangle(0, (ClientRectangle.Bottom - 240) / 2, 240, 240);
                }

                Rectangle srcRect = new Rectangle(0, 0, 480, 480);
                g.DrawImage(frameworkBmp, destRect, srcRect, GraphicsUnit.Pixel);
            }

            using (Bitmap logoBmp = new Bitmap(Properties.Resources.Obraria_Splash_Framework_220_110))
            {
                Rectangle destRect, srcRect;

                // Logo goes in the bottom-right corner, halved to 110x55 on clients narrower than
                // 480.
                if (ClientRectangle.Width < 480)
                {
                    destRect = new Rectangle(ClientRectangle.Right - 110, ClientRectangle.Bottom - 55, 110, 55);
                }
                else
                {
                    destRect = new Rectangle(ClientRectangle.Right - 220, ClientRectangle.Bottom - 110, 220, 110);
                }

                srcRect = new Rectangle(0, 0, 220, 110);
                g.DrawImage(logoBmp, destRect, srcRect, GraphicsUnit.Pixel);
            }

            // OnPaint builds the buffer before drawing text, so these are set before it reads
            // them; at factor 1 they are 60 and 4 pixels.
            _headerHeight = (int)(60.0f * NorlanorCore.Instance.EnvironmentManager.ScreenScaleFactor);
            _laserWidth = (int)(4.0f * NorlanorCore.Instance.EnvironmentManager.ScreenScaleFactor);
            // The header band is painted over the watermark with BackColor, then the same brush is
            // recolored for the line and the centered app name.
            using (SolidBrush headerBrush = new SolidBrush(BackColor))
            {
                g.FillRectangle(headerBrush, new Rectangle(0, 0, ClientRectangle.Width, _headerHeight));

                headerBrush.Color = Color.FromArgb(255, 196, 36);
                g.FillRectangle(headerBrush, new Rectangle(0, _headerHeight, ClientRectangle.Width, _laserWidth));

                using (Font f = new Font(FontFamily.GenericSansSerif, 16.0f, FontStyle.Bold))
                {
                    g.DrawString(NorlanorCore.Instance.EnvironmentManager.AppName, f, headerBrush, new RectangleF(0, 0, ClientRectangle.Width, _headerHeight), new StringFormat() { Alignment = StringAlignment.Center, LineAlignment = StringAlignment.Center });
                }
            }
			}
        }

		#endregion

		#region Component Designer generated code
		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if (components != null) 
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		/// <summary>
		/// Required method for Designer support - do not modify 
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.SuspendLayout();
			this.AutoScaleDimensions = new System.Drawing.SizeF(96F, 96F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
			this.AutoScroll = true;
			this.ClientSize = new System.Drawing.Size(238, 295);
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "SplashScreen";
			this.Text = "Norlanor";
			this.WindowState = System.Windows.Forms.FormWindowState.Maximized;
			this.ResumeLayout(false);

		}
		#endregion
	}
}

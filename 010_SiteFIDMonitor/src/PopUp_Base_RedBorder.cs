/*
 * Shows a pop-up over a darkened snapshot of the primary screen, with a rounded red frame around a
 * centred box that holds the blueprint's controls. InitializeControls moves the blueprint's
 * top-level controls into one inner panel. InitializeData then renders the whole background once
 * into an off-screen bitmap: screen capture, dark overlay, highlight edge, red frame and interior
 * fill. It also sizes the panel to the interior rectangle and arms a one-shot sound.
 * OnPaintBackground copies that bitmap onto each paint and plays the sound on the first paint
 * after each InitializeData.
 */
using System;
using System.Drawing;
using System.Text;
using System.Windows.Forms;
using Norlanor;
using Norlanor.Forms;

namespace SiteFID_Monitor
{
	public class PopUp_Base_RedBorder : NorlanorPopUp, IExtendedAttributeSupporter
	{
		/// <summary>
		/// Multiplier for every pixel measure in the drawing, including the configured box size;
		/// with the default 2, a configured width of 100 becomes 200 pixels.
		/// </summary>
		protected internal static int s_scaleFactor = 2;


		/// <summary>
		/// Full-screen background rendered by InitializeData and copied by OnPaintBackground; it
		/// must exist before the first background paint.
		/// </summary>
		private Bitmap m_bmpBuffer = null;
		private System.Drawing.Rectangle m_rectBorderHiLite;
		private System.Drawing.Rectangle m_rectBorderOuter;
		private System.Drawing.Rectangle m_rectBorderInner;
		private System.Drawing.Rectangle m_rectInterior;
		private Panel m_Panel;
		/// <summary>
		/// The three brushes belong to this form and are disposed in Dispose; the interior and
		/// highlight colours are replaced in InitializeData.
		/// </summary>
		private SolidBrush m_brBorder = new SolidBrush(Color.Red);
		private SolidBrush m_brBorderHiLite = new SolidBrush(Color.White);
		private SolidBrush m_brInterior = new SolidBrush(Color.CornflowerBlue);
		private bool m_PlayPopUpSound;


		public PopUp_Base_RedBorder(string BlueprintFilePath) : base(BlueprintFilePath)
		{
		}

		/// <summary>
		/// Sets the title from the localized resource and logs it; a lookup failure is logged and
		/// does not stop activation.
		/// </summary>
		protected override void OnActivated(EventArgs e)
		{
			base.OnActivated(e);

			try
			{
				this.Text = CultureManager.GetString(base.TextRK);
				LoggingService.Log('I', "NorlanorScreen: PopUp_Base Warning Shown: " + Text);
			}
			catch (Exception ex)
			{
				LoggingService.Log('E', "Encountered exception: PopUp_Base Warning: " + ex.Message);
			}
		}

		/// <summary>
		/// Base disposal runs first; the buffer and brushes are released only on explicit disposal
		/// and set to null so a repeat call skips them.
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
			}
		}

		protected override void InitializeControls()
		{
			base.InitializeControls();

			if (m_Panel == null)
			{
				m_Panel = new Panel();
				m_Panel.Parent = this;
			}

			// Only controls whose parent is this form move into the panel, so nested controls keep
			// their own containers; the parent is cleared before it is reassigned.
			foreach (Control ctrl in this.m_BlueprintControls)
			{
				if (object.ReferenceEquals(ctrl.Parent, this))
				{
					ctrl.Parent = null;
					ctrl.Parent = m_Panel;
				}
			}
		}

		protected override void InitializeData()
		{
			base.InitializeData();

			m_brInterior.Color = ThemeManager.CurrentTheme.GetColor("Bubble.BackColor");
			m_brBorderHiLite.Color = Color.WhiteSmoke;

			if (m_bmpBuffer != null)
			{
				m_bmpBuffer.Dispose();
				m_bmpBuffer = null;
			}

			// Any earlier buffer is released first, so repeated InitializeData calls leave one
			// full-screen bitmap alive.
			m_bmpBuffer = new Bitmap(Screen.PrimaryScreen.Bounds.Width, Screen.PrimaryScreen.Bounds.Height);
			Graphics G = Graphics.FromImage(m_bmpBuffer);
			Bitmap Scrn = null;

			Scrn = NorlanorDraw.CaptureScreen(Screen.PrimaryScreen.Bounds);
			G.DrawImage(Scrn, 0, 0);
			Scrn.Dispose();
			Scrn = null;

			// A solid black bitmap is blended over the capture at alpha 180, which darkens the
			// screen behind the box.
			Bitmap bBlack = new Bitmap(Screen.PrimaryScreen.Bounds.Width, Screen.PrimaryScreen.Bounds.Height);
			Graphics g1 = Graphics.FromImage(bBlack);
			g1.Clear(Color.Black);
			g1.Dispose();
			g1 = null;

			NorlanorDraw.DrawImageAlpha(G, bBlack, 180, 0, 0);
			bBlack.Dispose();
			bBlack = null;

			// With the scale factor at 2 the frame is 16 pixels and the inner ring is 6 pixels.
			int BorderOuterWidth = (8 * s_scaleFactor);
			int BorderInnerWidth = (3 * s_scaleFactor);
			int MsgBoxWidth = 0;
			int MsgBoxHeight = 0;
			int MsgBoxX = 0;
			int MsgBoxY = 0;

			MsgBoxWidth = (this.m_configWidth * s_scaleFactor);
			MsgBoxHeight = (this.m_configHeight * s_scaleFactor);

			// The box is centred; on a 480-pixel-wide screen with a 200-pixel box, X is (480 -
			// 200) / 2 = 140, the inner ring starts at 134 and the red frame at 118.
			MsgBoxX = (Screen.PrimaryScreen.Bounds.Width - MsgBoxWidth) / 2;
			MsgBoxY = (Screen.PrimaryScreen.Bounds.Height - MsgBoxHeight) / 2;

			m_rectInterior = new Rectangle(MsgBoxX, MsgBoxY, MsgBoxWidth, MsgBoxHeight);
			m_rectBorderInner = new Rectangle(MsgBoxX - BorderInnerWidth, MsgBoxY - BorderInnerWidth, MsgBoxWidth + (BorderInnerWidth * 2), MsgBoxHeight + (BorderInnerWidth * 2));
			m_rectBorderOuter = new Rectangle(MsgBoxX - BorderInnerWidth - BorderOuterWidth, MsgBoxY - BorderInnerWidth - BorderOuterWidth, MsgBoxWidth + (BorderInnerWidth * 2) + (BorderOuterWidth * 2), MsgBoxHeight + (BorderInnerWidth * 2) + (BorderOuterWidth * 2));
			// The highlight starts one scale step further up and left but is only one step wider
			// and taller, so its right and bottom edges match the red frame and only a top-left
			// rim shows.
			m_rectBorderHiLite = new Rectangle(MsgBoxX - BorderInnerWidth - BorderOuterWidth - s_scaleFactor, MsgBoxY - BorderInnerWidth - BorderOuterWidth - s_scaleFactor, MsgBoxWidth + (BorderInnerWidth * 2) + (BorderOuterWidth * 2) + s_scaleFactor, MsgBoxHeight + (BorderInnerWidth * 2) + (BorderOuterWidth * 2) + s_scaleFactor);

			// Painted in order highlight, red frame, then interior fill; each later shape covers
			// the earlier one's middle, so this order forms the rings.
			NorlanorDraw.FillRoundedRectangle(G, m_brBorderHiLite, m_rectBorderHiLite, 11 * s_scaleFactor);

			NorlanorDraw.FillRoundedRectangle(G, m_brBorder, m_rectBorderOuter, 11 * s_scaleFactor);
			NorlanorDraw.FillRoundedRectangle(G, m_brInterior, m_rectBorderInner, 5 * s_scaleFactor);

			G.Dispose();
			G = null;

			// The panel covers only the interior rectangle and takes the fill colour, so the
			// 6-pixel inner ring painted in that colour joins the panel into one area.
			m_Panel.Bounds = m_rectInterior;
			m_Panel.BackColor = m_brInterior.Color;
			m_PlayPopUpSound = true;
		}

		protected override void OnPaintBackground(System.Windows.Forms.PaintEventArgs e)
		{
			e.Graphics.DrawImage(m_bmpBuffer, 0, 0);
			// The flag set by InitializeData makes the sound play once per initialization rather
			// than on every repaint.
			if (m_PlayPopUpSound)
			{
				Norlanor.NorlanorCore.Instance.DeviceManager.AUDIO_PlayWav(@"\Windows\infbeg.wav");
				m_PlayPopUpSound = false;
			}
		}
	}
}

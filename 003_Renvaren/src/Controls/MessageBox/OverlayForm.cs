using System;
using System.Windows.Forms;
using System.Drawing;

using System.Collections.Generic;
using Renvaren.CoreDraw;

namespace Renvaren.Controls.MessageBox
{
	/// <summary>
	///  Base class for forms with background overlay.
	/// </summary>
	/// <remarks>
	///  This class is able to display forms with background overlay. The overlay is
	///  a semitransparent layer blended over a copy of the screen.
	/// </remarks>
	public class OverlayForm : Form
	{
		private static CoreDraw.OffScreenBitmap m_backgroundBitmap;
		private static CoreDraw.OffScreenBitmap m_offScreenBitmap;

		private int m_initState = 0;
		private Rectangle m_taskBarRect = Rectangle.Empty;
		private Rectangle m_backgroundBounds = Rectangle.Empty;
		private bool m_clipClientRect;

		/// <overloads>Creates an instance of the derived form.</overloads>
		/// <summary>
		///  Constructor.
		/// </summary>
		public OverlayForm()
		{

			// Both ternaries below sit inside a non-Pocket PC branch, so they always pick None and
			// Normal.
			if (!Platform.IsPocketPC)
			{
				FormBorderStyle = Platform.IsPocketPC ? FormBorderStyle.FixedDialog : FormBorderStyle.None;

				MinimizeBox = false;
				MaximizeBox = false;
				ControlBox = false;
				WindowState = Platform.IsPocketPC ? FormWindowState.Maximized : FormWindowState.Normal;
			}

			// SetStyle is protected, so it is reached through reflection. This branch never runs
			// on Windows CE.
			if (Environment.OSVersion.Platform != PlatformID.WinCE)
			{
				System.Type t = this.GetType();
				if (t != null)
				{
					System.Reflection.MethodInfo method = t.GetMethod("SetStyle", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.Instance);
					if (method != null)
						method.Invoke(this, new object[] { (int)ControlStyles.SupportsTransparentBackColor, true });
				}
			}

			// Alpha 0xA0 (160 of 255) black. OnPaint blends BackColor over the whole window, so
			// this sets how strongly the snapshot is dimmed.
			BackColor = Color.FromArgb(unchecked((int)(0xA0000000)));
			ClipClientRect = false;
		}


		/// <summary>
		///  Calculates the client rectangle of the owner form.
		/// </summary>
		/// <remarks>
		///  If you override this function, you should also override
		///  the Render function.
		/// </remarks>
		protected virtual Rectangle CalcClientRect()
		{
			return ClientRectangle;
		}

		/// <summary>
		///  If true the overay is drawn outside the result of <see cref="CalcClientRect"/>.
		/// </summary>
		protected bool ClipClientRect
		{
			get { return m_clipClientRect; }
			set { m_clipClientRect = value; }
		}

		/// <summary>
		///  Performs actual rendering of the owner form.
		/// </summary>
		/// <remarks>
		///  If you override this function, you should also override
		///  the CalcClientRect function.
		/// </remarks>
		protected virtual void Render(System.Drawing.Graphics g, System.Drawing.Point offset)
		{
		}

		/// <summary>
		/// Adds eight rectangles around c: four edge strips b wide, then four corner squares b/2
		/// wide. For c = (10,10,100,50) and b = 4 the left strip is (6,10,4,50) and the top-left
		/// corner is (8,8,2,2).
		/// </summary>
		private void GetRects(List<Rectangle> r, Rectangle c, int b)
		{
			r.Add(new Rectangle(c.X - b, c.Y, b, c.Height));
			r.Add(new Rectangle(c.Right, c.Y, b, c.Height));
			r.Add(new Rectangle(c.X, c.Y - b, c.Width, b));
			r.Add(new Rectangle(c.X, c.Bottom, c.Width, b));

			int h = b / 2;
			r.Add(new Rectangle(c.X - h, c.Y - h, h, h));
			r.Add(new Rectangle(c.Right, c.Y - h, h, h));
			r.Add(new Rectangle(c.X - h, c.Bottom, h, h));
			r.Add(new Rectangle(c.Right, c.Bottom, h, h));
		}

		/// <summary>
		/// The bitmap is a square whose side is the larger screen dimension, so it fits either
		/// orientation. A 240x320 screen gives 320x320. It is static and shared by every overlay
		/// form.
		/// </summary>
		internal static CoreDraw.OffScreenBitmap GetBackgroundBitmap()
		{
			if (m_backgroundBitmap == null)
			{
				int dim = (Screen.PrimaryScreen.Bounds.Width > Screen.PrimaryScreen.Bounds.Height)
					? Screen.PrimaryScreen.Bounds.Width
					: Screen.PrimaryScreen.Bounds.Height;

				m_backgroundBitmap = new CoreDraw.OffScreenBitmap(dim, dim);
			}
			return m_backgroundBitmap;
		}

		internal static CoreDraw.OffScreenBitmap GetOffScreenBitmap()
		{
			if (m_offScreenBitmap == null)
			{
				int dim = (Screen.PrimaryScreen.Bounds.Width > Screen.PrimaryScreen.Bounds.Height)
					? Screen.PrimaryScreen.Bounds.Width
					: Screen.PrimaryScreen.Bounds.Height;

				m_offScreenBitmap = new CoreDraw.OffScreenBitmap(dim, dim);
			}

			return m_offScreenBitmap;
		}

		/// <summary>
		///  Draws the form.
		/// </summary>
		/// <remarks>
		///  This function draws transparent overlay in the desired area (by default,
		///  the area of the form client rectangle is omited).  Then it calls the
		///  <see cref="OverlayForm.Render"/> function which is usently overriden
		///  in derived form.
		/// </remarks>
		/// <param name="e"></param>
		protected override void OnPaint(PaintEventArgs e)
		{
			// The snapshot in the background bitmap is drawn onto the off-screen bitmap, and the
			// result is shown from that one.
			CoreDraw.OffScreenBitmap offScreenBitmap = GetOffScreenBitmap();
			CoreDraw.OffScreenBitmap backgroundBitmap = GetBackgroundBitmap();

			Rectangle r = this.Bounds;
			Rectangle clientRect = CalcClientRect();

			using (CoreDraw.OffScreenGraphics gr = CoreDraw.OffScreenGraphics.FromVirtualImage(offScreenBitmap))
			{
				// The overlay is skipped only when clipping is on and the area being repainted
				// lies wholly inside the client rectangle.
				if (!ClipClientRect || !clientRect.Contains(e.ClipRectangle))
				{
					CoreDraw.OffScreenGraphics.DrawImage(gr.Graphics, backgroundBitmap, this.Bounds, m_backgroundBounds);

					// border
					int b = 2;	// border width
					// The factor is truncated to an integer. 96 and 144 dpi give 2, and 192 dpi
					// gives 4.
					b *= (int)(e.Graphics.DpiY / 96.0f);

					List<Rectangle> l = new List<Rectangle>();
					// Entry 0 is the whole window and pairs with c[0]. Entries 1 to 8 come from
					// GetRects and pair with c[1] to c[8], so both lists must stay the same length
					// and in the same order.
					l.Add(this.Bounds);
					GetRects(l, clientRect, b);

					Color[] c = new Color[9];
					c[0] = this.BackColor;
					// Alpha 0x50 (80 of 255) black for the border strips around the client area.
					c[1] = Color.FromArgb(0x50000000);
					c[2] = Color.FromArgb(0x50000000);
					c[3] = Color.FromArgb(0x50000000);
					c[4] = Color.FromArgb(0x50000000);
					c[5] = Color.FromArgb(0x50000000);
					c[6] = Color.FromArgb(0x50000000);
					c[7] = Color.FromArgb(0x50000000);
					c[8] = Color.FromArgb(0x50000000);

					CoreDraw.ExtendDraw.BlendRects(offScreenBitmap, this.Bounds, l.ToArray(), c);
				}

				// Derived content is drawn after the overlay, so it sits on top of the dimming.
				Render(gr.Graphics, new Point(0, 0));

				// display
				if (Environment.OSVersion.Platform == PlatformID.WinCE)
				{
					CoreDraw.ExtendDraw.BitBlt(e.Graphics, new Rectangle(r.X, r.Y, r.Width, r.Height), gr.Graphics, 0, 0);
				}
				else
				{
					e.Graphics.DrawImage(
						offScreenBitmap.Image,
						r.X,
						r.Y,
						new Rectangle(0, 0, r.Width, r.Height),
						GraphicsUnit.Pixel);
				}
			}

		}

		/// <summary>
		///  Does not allow the platform to draw the form background.
		/// </summary>
		protected override void OnPaintBackground(PaintEventArgs e)
		{
		}

		/// <summary>
		///  OnLoad event handler.
		/// </summary>
		/// <param name="e">Event arguments.</param>
		protected override void OnLoad(EventArgs e)
		{
			// The state is read before the base call. That way one event runs only one step, even
			// though PreInit changes m_initState. The first event runs PreInit after the base
			// handler, and the next one runs PostInit before it.
			int initState = m_initState;
			if (initState == 1)
				PostInit();

			base.OnLoad(e);

			if (initState == 0)
				PreInit();
		}

		/// <summary>
		///  OnActivated event handler.
		/// </summary>
		/// <param name="e">Event arguments.</param>
		protected override void OnActivated(EventArgs e)
		{
			int initState = m_initState;
			if (initState == 1)
				PostInit();

			base.OnActivated(e);

			if (initState == 0)
				PreInit();
		}

		/// <summary>
		/// The window is resized to the screen before the copy, so the snapshot covers the whole
		/// window. The task bar is hidden only after the copy, so it still shows in the dimmed
		/// background.
		/// </summary>
		private void PreInit()
		{
			Rectangle r = Screen.PrimaryScreen.Bounds;
			if (Platform.IsPocketPC && Menu != null)
			{
				r.Height -= SystemInformation.MenuHeight;
			}
			Platform.SetBounds(this.Handle, r);

			PrepareBackground();

			if (Platform.IsPocketPC)
			{
				// Holds Rectangle.Empty when the task bar window is not found. PostInit and
				// OnDeactivate then leave it alone.
				m_taskBarRect = Platform.HideTaskBar();
			}

			// Marks the next OnLoad or OnActivated call to run PostInit.
			m_initState = 1;
		}

		private void PostInit()
		{
			// Makes the form topmost before the task bar is restored, so the dialog stays above
			// it.
			TopMost = true;

			if (Platform.IsPocketPC)
			{
				Platform.SendBackTaskBar();
			}

			Rectangle r = Screen.PrimaryScreen.Bounds;
			if (Platform.IsPocketPC && Menu != null)
			{
				r.Height -= SystemInformation.MenuHeight;
			}
			Platform.SetBounds(this.Handle, r);


			if (Platform.IsPocketPC)
			{
				if (!TaskBarRect.IsEmpty)
				{
					Platform.ShowTaskBar(m_taskBarRect);
				}
			}

			m_initState = 0;
			return;
		}


		/// <summary>
		///  OnDeactivate event handler.
		/// </summary>
		/// <param name="e">Event arguments.</param>
		protected override void OnDeactivate(EventArgs e)
		{
			if (Platform.IsPocketPC)
			{
				if (!TaskBarRect.IsEmpty)
				{
					Platform.ShowTaskBar(m_taskBarRect);
				}
			}

			if (Platform.IsPocketPC)
			{
				// When the setting is on, the form keeps its topmost place and only the task bar
				// is pushed down. Otherwise the form gives up topmost.
				if (PopupMenuForm.Settings.TopMost)
				{
					Platform.SendBackTaskBar();
				}
				else
					this.TopMost = false;
			}

			base.OnDeactivate(e);
		}

		/// <summary>
		///  Gets or sets an indicator whether the form is on top of all the windows.
		/// </summary>
		public new bool TopMost
		{
			// Reads WS_EX_TOPMOST from the window's extended style rather than the value stored by
			// Form.
			get { return Platform.GetTopMost(this.Handle); }

			set
			{
				// SetWindowPos is called only when the state actually changes.
				if (TopMost != value)
				{
					Platform.SetTopMost(this.Handle, value);
				}
			}
		}

		/// <summary>
		///  Bounds of a window that is partialy lost behind a center window.
		/// </summary>
		/// <remarks>
		///  If the center window is larger then the task bar then this
		///  property returns <see cref="Rectangle.Empty"/>.
		/// </remarks>
		private Rectangle TaskBarRect
		{
			get { return m_taskBarRect; }
		}

		private void PrepareBackground()
		{
			Rectangle clientRectangle = CalcClientRect();

			CoreDraw.OffScreenBitmap backgroundBitmap = GetBackgroundBitmap();

			// The bounds are relative to the window, and OnPaint uses them as the source area of
			// the snapshot.
			m_backgroundBounds = new Rectangle(0, 0, this.Width, this.Height);
			CoreDraw.ExtendDraw.CopyScreen(backgroundBitmap, this.Bounds);
		}

	}
}

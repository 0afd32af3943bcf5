using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.Windows.Forms;
using Renvaren.Drawing;
using Renvaren.CoreDraw;

namespace Renvaren.Controls.MessageBox
{
	/// <summary>
	/// Represents an element of a <see cref="MessageBoxEx"/> message.
	/// </summary>
	public class Element
	{
		/// <summary>
		/// Placeholder size until a caller sets Bounds.
		/// </summary>
		private Rectangle m_bounds = new Rectangle(0, 0, 100, 100);
		/// <summary>
		/// A screen resolution scale factor.
		/// </summary>
		protected float m_scale;
		/// <summary>
		/// A graphics instance.
		/// </summary>
		protected Graphics m_graphics;
		/// <summary>
		/// A parent control.
		/// </summary>
		protected Control m_parent;

		private Font m_font;
		private HorizontalAlignment m_textAlign;
		private Color m_foreColor;
		private Color m_backColor;
		private GradientColor m_backGradient;

		/// <summary>
		/// Gets or sets the font applied to the text displayed by the element.
		/// </summary>
		public Font Font
		{
			[System.Diagnostics.DebuggerStepThrough()]
			get { return m_font; }
			[System.Diagnostics.DebuggerStepThrough()]
			set { m_font = value; }
		}

		/// <summary>
		/// Gets or sets the alignment of text.
		/// </summary>
		public HorizontalAlignment TextAlign
		{
			[System.Diagnostics.DebuggerStepThrough()]
			get { return m_textAlign; }
			[System.Diagnostics.DebuggerStepThrough()]
			set { m_textAlign = value; }
		}

		/// <summary>
		/// Gets or sets the bounds of the element.
		/// </summary>
		public Rectangle Bounds
		{
			[System.Diagnostics.DebuggerStepThrough()]
			get { return m_bounds; }
			[System.Diagnostics.DebuggerStepThrough()]
			set { m_bounds = value; }
		}

		/// <summary>
		/// Gets or sets the left position of the element.
		/// </summary>
		public int Left
		{
			[System.Diagnostics.DebuggerStepThrough()]
			get { return m_bounds.X; }
			// Rectangle is a struct, so these setters change the field itself; assigning through
			// the Bounds property would only reach a copy.
			[System.Diagnostics.DebuggerStepThrough()]
			set { m_bounds.X = value; }
		}

		/// <summary>
		/// Gets or sets the top point of the element.
		/// </summary>
		public int Top
		{
			[System.Diagnostics.DebuggerStepThrough()]
			get { return m_bounds.Y; }
			[System.Diagnostics.DebuggerStepThrough()]
			set { m_bounds.Y = value; }
		}

		/// <summary>
		/// Gets or sets the width of the element.
		/// </summary>
		public int Width
		{
			[System.Diagnostics.DebuggerStepThrough()]
			get { return m_bounds.Width; }
			[System.Diagnostics.DebuggerStepThrough()]
			set { m_bounds.Width = value; }
		}

		/// <summary>
		/// Gets or sets the height of the element.
		/// </summary>
		public int Height
		{
			[System.Diagnostics.DebuggerStepThrough()]
			get { return m_bounds.Height; }
			[System.Diagnostics.DebuggerStepThrough()]
			set { m_bounds.Height = value; }
		}

		/// <summary>
		/// Gets the right point of the element.
		/// </summary>
		public int Right
		{
			[System.Diagnostics.DebuggerStepThrough()]
			get { return m_bounds.Right; }
		}

		/// <summary>
		/// Gets the bottom point of the element.
		/// </summary>
		public int Bottom
		{
			[System.Diagnostics.DebuggerStepThrough()]
			get { return m_bounds.Bottom; }
		}

		/// <summary>
		/// Gets the location of the element.
		/// </summary>
		public Point Location
		{
			[System.Diagnostics.DebuggerStepThrough()]
			get { return m_bounds.Location; }
		}

		/// <summary>
		/// Gets or sets the foreground color of the element.
		/// </summary>
		public virtual Color ForeColor
		{
			[System.Diagnostics.DebuggerStepThrough()]
			get { return m_foreColor; }
			[System.Diagnostics.DebuggerStepThrough()]
			set { m_foreColor = value; }
		}

		/// <summary>
		/// Gets or sets the background color of the element.
		/// </summary>
		public virtual Color BackColor
		{
			[System.Diagnostics.DebuggerStepThrough()]
			get { return m_backColor; }
			[System.Diagnostics.DebuggerStepThrough()]
			set { m_backColor = value; }
		}

		/// <summary>
		/// Gets or sets the background gradient of the element.
		/// </summary>
		public virtual GradientColor BackColorGradient
		{
			[System.Diagnostics.DebuggerStepThrough()]
			get { return m_backGradient; }
			[System.Diagnostics.DebuggerStepThrough()]
			set { m_backGradient = value; }
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="Element"/> class.
		/// </summary>
		/// <param name="parent">A parent control.</param>
		/// <param name="scale">A screen resolution scale factor.</param>
		/// <param name="g">A graphics instance.</param>
		public Element(Control parent, float scale, Graphics g)
		{
			m_graphics = g;
			m_parent = parent;
			m_scale = scale;

			// Colours and gradient are read from MessageBoxEx.Settings once here. Later
			// assignments to those settings do not reach existing elements.
			ForeColor = MessageBoxEx.Settings.Foreground;
			BackColor = MessageBoxEx.Settings.Background;
			BackColorGradient = MessageBoxEx.Settings.BackgroundGradient;

			this.Font = new Font("Tahoma", 10, FontStyle.Regular);
		}

		/// <summary>
		/// Forces the control to invalidate its client area and immediately
		/// redraw itself and any child controls.
		/// </summary>
		public void Invalidate()
		{
			// Repaint requests that arrive after the parent has been disposed are dropped without
			// repainting.
			try
			{
				// From another thread, the call re-runs itself on the UI thread, and EndInvoke
				// blocks until it has finished.
				if (m_parent.InvokeRequired)
				{
					IAsyncResult ia = null;
					lock (m_parent)
					{
						ia = m_parent.BeginInvoke(new System.Threading.ThreadStart(Invalidate));
					}
					if (ia != null)
					{
						m_parent.EndInvoke(ia);
					}
				}
				else
				{
					m_parent.Invalidate(this.Bounds);
					// Paints the invalidated area at once rather than waiting for the message
					// loop.
					m_parent.Update();
				}
			}
			catch (ObjectDisposedException)
			{

			}
		}

		/// <summary>
		/// Raises the OnResize event.
		/// </summary>
		public virtual void OnResize()
		{

		}
	}

	/// <summary>
	/// Represents a title element of a <see cref="MessageBoxEx"/> message.
	/// </summary>
	public class TitleElement : Element
	{
		/// <summary>
		/// Margin in 96-DPI pixels. Every GetMargin value uses these units and is multiplied by
		/// m_scale.
		/// </summary>
		private const int MARGIN = 4;

		private string m_text;
		private bool m_bMultiLine;

		private MessageBoxIconStyle m_iconStyle;
		private MessageBoxIcon m_icon;

		private static Image m_icons;

		static ImageAttributes m_iconsAttr;

		static TitleElement()
		{
			m_iconsAttr = new ImageAttributes();
			// Pixels of exactly RGB 255,0,255 in the icon strip are drawn transparent.
			m_iconsAttr.SetColorKey(Color.FromArgb(255, 0, 255), Color.FromArgb(255, 0, 255));
		}

		/// <summary>
		/// Loads an icon resource.
		/// </summary>
		internal static void LoadIcons()
		{
			// Loads only once. If the resource is missing, m_icons stays null and no icon is
			// drawn.
			if (m_icons == null)
			{
				System.IO.Stream s = typeof(TitleElement).Assembly.GetManifestResourceStream("Renvaren.Controls.MessageBox.icons.bmp");
				if (s != null)
				{
					m_icons = new Bitmap(s);
				}
			}
		}

		/// <summary>
		/// Gets or sets the displayed text of the element.
		/// </summary>
		public string Text
		{
			[System.Diagnostics.DebuggerStepThrough()]
			get { return m_text; }
			[System.Diagnostics.DebuggerStepThrough()]
			set { m_text = value; }
		}

		/// <summary>
		/// Gets or sets the style of displayed icon.
		/// </summary>
		public MessageBoxIconStyle IconStyle
		{
			[System.Diagnostics.DebuggerStepThrough()]
			get { return m_iconStyle; }
			[System.Diagnostics.DebuggerStepThrough()]
			set { m_iconStyle = value; }
		}

		/// <summary>
		/// Gets or sets the icon that is being rendered.
		/// </summary>
		public MessageBoxIcon Icon
		{
			[System.Diagnostics.DebuggerStepThrough()]
			get { return m_icon; }
			[System.Diagnostics.DebuggerStepThrough()]
			set { m_icon = value; }
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="TitleElement"/> class.
		/// </summary>
		/// <param name="parent">A parent control.</param>
		/// <param name="scale">A current resolution scale factor.</param>
		/// <param name="g">A graphics instance.</param>
		public TitleElement(Control parent, float scale, Graphics g) : base(parent, scale, g)
		{
		}

		/// <summary>
		/// A margin of 36 reserves room for the icon: at 192 DPI it becomes 72 pixels, covering the
		/// 64-pixel icon and its 4-pixel inset. Centred text reserves the same space on both sides
		/// to stay centred; without an icon it gets 20 on each side.
		/// </summary>
		private int GetMargin(HorizontalAlignment margin)
		{
			if (this.IconStyle == MessageBoxIconStyle.None)
			{
				if (this.TextAlign == HorizontalAlignment.Center)
				{
					return 20;
				}
				else
				{
					return MARGIN;
				}
			}
			else
			{
				if (this.TextAlign == HorizontalAlignment.Center)
				{
					return 36;
				}
				if (margin == HorizontalAlignment.Left)
				{
					if (this.IconStyle == MessageBoxIconStyle.Left)
					{
						return 36;
					}
					return MARGIN;
				}
				if (this.IconStyle == MessageBoxIconStyle.Left)
				{
					return MARGIN;
				}
				else
				{
					return 36;
				}
			}
		}

		/// <summary>
		/// The returned bounds are relative to the element, without the render offset.
		/// </summary>
		private Rectangle GetTextBounds(Graphics g)
		{
			Rectangle bounds = this.Bounds;
			int left = GetMargin(HorizontalAlignment.Left);
			int right = GetMargin(HorizontalAlignment.Right);

			bounds.X += (int)(left * m_scale);
			bounds.Width -= (int)((left + right) * m_scale);

			if (m_bMultiLine)
			{
				Size s = g.MeasureString(this.Text, this.Font, bounds.Width, true);
				int h = s.Height;
				if (h < bounds.Height)
				{
					bounds.Y += (bounds.Height - h) / 2;
					bounds.Height = h;
				}
			}
			return bounds;
		}

		/// <summary>
		/// Raises the OnResize event.
		/// </summary>
		public override void OnResize()
		{
			using (Graphics g = m_parent.CreateGraphics())
			{
				if (!String.IsNullOrEmpty(this.Text))
				{
					int width = (int)(this.Width - (GetMargin(HorizontalAlignment.Left) + GetMargin(HorizontalAlignment.Right)) * m_scale);
					Size s = g.MeasureString(this.Text, this.Font, width, true);
					// Height is the text height plus one scaled margin. Multiline titles get 50
					// more scaled pixels when MultilineSpace is set. Empty text leaves the height
					// unchanged before the minimums below.
					int height = (int)(s.Height + MARGIN * m_scale);
					if (m_bMultiLine)
					{
						if (MessageBoxEx.Settings.MultilineSpace)
						{
							height += (int)(50 * m_scale);
						}
					}
					this.Height = height;
				}

				// The minimum is 27 scaled pixels, which is 54 at 192 DPI.
				if (this.Height < (int)(27 * m_scale))
				{
					this.Height = (int)(27 * m_scale);
				}

				if (this.IconStyle != MessageBoxIconStyle.None)
				{
					// This follows DpiY/192 rather than m_scale; 68 pixels at 192 DPI leaves room
					// for the 64-pixel icon.
					int iconHeight = (int)(68 * g.DpiY / 192);
					if (this.Height < iconHeight)
					{
						this.Height = iconHeight;
					}
				}
			}
		}

		/// <summary>
		/// Sets the text and if the text will be displayed in more than one line.
		/// </summary>
		/// <param name="text">The text.</param>
		/// <param name="bMultiLine">if set to <c>true</c> the text will be displayed in more than one line.</param>
		public void SetText(string text, bool bMultiLine)
		{
			this.Text = text;
			// Set before OnResize, which reads it.
			this.m_bMultiLine = bMultiLine;
			OnResize();
		}

		/// <summary>
		/// Renders the specified graphics.
		/// </summary>
		/// <param name="g">The graphics.</param>
		/// <param name="offset">The offset.</param>
		public void Render(Graphics g, Point offset)
		{
			Rectangle bounds = this.Bounds;
			bounds.X += offset.X;
			bounds.Y += offset.Y;

			using (Brush b = new SolidBrush(this.ForeColor))
			{
				using (Region reg = g.Clip)
				{
					Rectangle rcOutlineClip = bounds;
					// The whole title is first filled with ForeColor. The background is then drawn
					// m_scale pixels inside, leaving that colour as an outline.
					g.FillRoundedRectangle(b, rcOutlineClip, (int)(m_scale * 5), RoundedCornerStyles.TopLeft | RoundedCornerStyles.TopRight);
					rcOutlineClip.Inflate((int)-m_scale, (int)-m_scale);

					if (this.BackColorGradient != null && this.BackColorGradient.CanDraw)
					{
						// Only the top corners are rounded here.
						using (Region rgnBg = GraphicsEx.RoundedRegion(rcOutlineClip.X, rcOutlineClip.Y, rcOutlineClip.Width, rcOutlineClip.Height, (int)(m_scale * 2), RoundedCornerStyles.TopLeft | RoundedCornerStyles.TopRight))
						{
							rgnBg.Intersect(reg);
							g.Clip = rgnBg;
							this.BackColorGradient.Draw(g, rcOutlineClip);
						}
						g.Clip = reg;
					}
					else
					{
						using (Brush bb = new SolidBrush(this.BackColor))
						{
							g.FillRoundedRectangle(bb, rcOutlineClip, (int)(m_scale * 5), RoundedCornerStyles.TopLeft | RoundedCornerStyles.TopRight);
						}
					}

					// The icon uses the outer bounds, while the text gets its margins from
					// GetTextBounds.
					DrawIcon(g, bounds);

					bounds = GetTextBounds(g);
					bounds.X += offset.X;
					bounds.Y += offset.Y;

					// The clip is set before the width is widened below, so an over-long single
					// line is cut off at the text area instead of wrapping.
					using (Region rgnText = new Region(bounds))
					using (StringFormat format = new StringFormat())
					{
						g.Clip = rgnText;
						if (!this.m_bMultiLine)
						{
							SizeF sz = g.MeasureString(this.Text, this.Font);
							if (bounds.Width <= sz.Width)
							{
								bounds.Width = (int)sz.Width;
							}
							format.LineAlignment = StringAlignment.Center;
						}
						format.Alignment = this.TextAlign == System.Windows.Forms.HorizontalAlignment.Center ? StringAlignment.Center : this.TextAlign == System.Windows.Forms.HorizontalAlignment.Left ? StringAlignment.Near : StringAlignment.Far;
						g.DrawString(this.Text, this.Font, b, bounds, format);
						g.Clip = reg;
					}
				}
			}
		}

		private void DrawIcon(Graphics g, Rectangle rc)
		{
			Rectangle rcTarget = Rectangle.Empty;
			if (this.IconStyle != MessageBoxIconStyle.None)
			{
				if (this.Icon != MessageBoxIcon.None)
				{
					if (m_icons != null && m_iconsAttr != null)
					{
						try
						{
							int nIconOffset = -1;
							switch (this.Icon)
							{
							case MessageBoxIcon.Hand:
								nIconOffset = 0;
								break;

							case MessageBoxIcon.Question:
								nIconOffset = 1;
								break;

							case MessageBoxIcon.Exclamation:
								nIconOffset = 2;
								break;

							case MessageBoxIcon.Asterisk:
								nIconOffset = 3;
								break;
							}
							if (nIconOffset >= 0)
							{
								// The strip holds 64x64 cells in the order Hand, Question,
								// Exclamation, Asterisk. Other icons draw nothing.
								int nX = nIconOffset * 64;
								int nY = 0;
								int nSideW;
								int nSideH;

								// Cells are drawn at 64*DPI/192, which is 32 pixels at 96 DPI and
								// 64 at 192.
								nSideW = (int)(64 * g.DpiX / 192);
								nSideH = (int)(64 * g.DpiY / 192);

								// Centred vertically and set 2 scaled pixels in from the left or
								// right edge.
								rcTarget = new Rectangle(
									this.IconStyle == MessageBoxIconStyle.Left ? rc.X + (int)(2 * m_scale) : rc.Right - nSideW - (int)(2 * m_scale),
									rc.Top + (rc.Height - nSideH) / 2,
									nSideW,
									nSideH);
								g.DrawImage(m_icons, rcTarget, nX, nY, 64, 64, GraphicsUnit.Pixel, m_iconsAttr);
							}
						}
						catch (Exception ex)
						{
							throw ex;
						}
					}
				}
			}
		}
	}
}

/*
 * Defines one entry of the message box menu: its text, optional image, colours, an enabled flag
 * and the result value it stands for. Assigning Text strips '&' markers and records which
 * characters to underline, unless the global NoPrefix setting is on. The owner paints the item
 * through OnRender with a MenuItemRenderArgs, which supplies the graphics, bounds, position and
 * fallback colours. OnRender draws the background, then the content, then a disabled overlay.
 * Invalidate raises an internal event so the owner can repaint. MessageBoxEx.Settings is read both
 * when text is assigned and when the item is drawn.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using Renvaren.Drawing;
using Renvaren.CoreDraw;

namespace Renvaren.Controls.MessageBox
{
	/// <summary>
	/// Represents an item of a <see cref="MessageBoxEx"/> menu.
	/// </summary>
	public class MenuItem
	{
		/// <summary>
		/// Horizontal padding in 96-DPI pixels. Content rendering multiplies it by DpiX / 96, so it
		/// becomes 6 px at 144 DPI.
		/// </summary>
		private const int MARGIN = 4;

		private string m_text = string.Empty;
		/// <summary>
		/// Handlers of the Invalidated event, combined and removed by that event's synchronized
		/// accessors.
		/// </summary>
		private EventHandler m_invalidated;

		private object m_tag;
		private Bitmap m_image;
		private HorizontalAlignment m_imageAlign;
		private MessageBoxTextImageRelation m_textImageRelation;
		private bool m_enabled;
		private bool m_multiline;
		private Color m_foreColor;
		private Color m_backColor;
		private GradientColor m_backColorGradient;
		private Color m_selectedForeColor;
		private Color m_selectedBackColor;
		private GradientColor m_selectedBackColorGradient;
		private int m_height;
		private object m_result;
		/// <summary>
		/// Positions in the stripped Text of the characters to underline. SetPrefix rebuilds this
		/// list each time Text is assigned without NoPrefix.
		/// </summary>
		private List<int> m_prefixIndexes;

		/// <summary>
		/// Gets or sets a user-defined value associated with this item.
		/// </summary>
		public object Tag
		{
			[System.Diagnostics.DebuggerStepThrough()]
			get { return m_tag; }
			[System.Diagnostics.DebuggerStepThrough()]
			set { m_tag = value; }
		}

		/// <summary>
		/// Gets or sets an image associated with the item.
		/// </summary>
		public Bitmap Image
		{
			[System.Diagnostics.DebuggerStepThrough()]
			get { return m_image; }
			[System.Diagnostics.DebuggerStepThrough()]
			set { m_image = value; }
		}

		/// <summary>
		/// Gets or sets the alignment of the image.
		/// </summary>
		public HorizontalAlignment ImageAlign
		{
			[System.Diagnostics.DebuggerStepThrough()]
			get { return m_imageAlign; }
			[System.Diagnostics.DebuggerStepThrough()]
			set { m_imageAlign = value; }
		}

		/// <summary>
		/// Specifies how the image is aligned relative to the text.
		/// </summary>
		public MessageBoxTextImageRelation TextImageRelation
		{
			get { return m_textImageRelation; }
			set { m_textImageRelation = value; }
		}

		/// <summary>
		/// Gets or sets a value indicating whether the item can respond to user interaction.
		/// </summary>
		public bool Enabled
		{
			[System.Diagnostics.DebuggerStepThrough()]
			get { return m_enabled; }
			[System.Diagnostics.DebuggerStepThrough()]
			set { m_enabled = value; }
		}

		/// <summary>
		/// Gets or sets the item's text.
		/// </summary>
		public string Text
		{
			[System.Diagnostics.DebuggerStepThrough()]
			get { return m_text ?? string.Empty; }
			set
			{
				// NoPrefix is read at assignment time, so changing the setting later does not
				// reprocess text already stored. When NoPrefix is set the value is stored as is,
				// and null reads back as empty. Otherwise SetPrefix is called, and it needs
				// non-null text.
				if (MessageBoxEx.Settings.NoPrefix)
				{
					m_text = value;
				}
				else
				{
					m_text = this.SetPrefix(value);
				}
			}
		}

		/// <summary>
		/// Gets or sets a value indicating whether the text will be displayed
		/// in more than one line.
		/// </summary>
		public bool Multiline
		{
			[System.Diagnostics.DebuggerStepThrough()]
			get { return m_multiline; }
			[System.Diagnostics.DebuggerStepThrough()]
			set { m_multiline = value; }
		}

		/// <summary>
		/// Gets or sets the default foreground color of the item.
		/// </summary>
		public Color ForeColor
		{
			[System.Diagnostics.DebuggerStepThrough()]
			get { return m_foreColor; }
			[System.Diagnostics.DebuggerStepThrough()]
			set { m_foreColor = value; }
		}

		/// <summary>
		/// Gets or sets the default background color of the item.
		/// </summary>
		public Color BackColor
		{
			[System.Diagnostics.DebuggerStepThrough()]
			get { return m_backColor; }
			[System.Diagnostics.DebuggerStepThrough()]
			set { m_backColor = value; }
		}

		/// <summary>
		/// Gets or sets the gradient background of the item.
		/// </summary>
		public GradientColor BackColorGradient
		{
			[System.Diagnostics.DebuggerStepThrough()]
			get { return m_backColorGradient; }
			[System.Diagnostics.DebuggerStepThrough()]
			set { m_backColorGradient = value; }
		}

		/// <summary>
		/// Gets or sets the selected foreground color of the item.
		/// </summary>
		public Color SelectedForeColor
		{
			[System.Diagnostics.DebuggerStepThrough()]
			get { return m_selectedForeColor; }
			[System.Diagnostics.DebuggerStepThrough()]
			set { m_selectedForeColor = value; }
		}

		/// <summary>
		/// Gets or sets the selected background color of the item.
		/// </summary>
		public Color SelectedBackColor
		{
			[System.Diagnostics.DebuggerStepThrough()]
			get { return m_selectedBackColor; }
			[System.Diagnostics.DebuggerStepThrough()]
			set { m_selectedBackColor = value; }
		}

		/// <summary>
		/// Gets or sets the gradient background of the item when selected.
		/// </summary>
		public GradientColor SelectedBackColorGradient
		{
			[System.Diagnostics.DebuggerStepThrough()]
			get { return m_selectedBackColorGradient; }
			[System.Diagnostics.DebuggerStepThrough()]
			set { m_selectedBackColorGradient = value; }
		}

		/// <summary>
		/// Gets or sets the height of the item.
		/// </summary>
		public int Height
		{
			[System.Diagnostics.DebuggerStepThrough()]
			get { return m_height; }
			[System.Diagnostics.DebuggerStepThrough()]
			set { m_height = value; }
		}

		/// <summary>
		/// Gets or sets the result associated with this item.
		/// </summary>
		public object Result
		{
			[System.Diagnostics.DebuggerStepThrough()]
			get { return m_result; }
			[System.Diagnostics.DebuggerStepThrough()]
			private set { m_result = value; }
		}

		/// <summary>
		/// Gets a list of indexes of the character that should be drawned as underlined.
		/// </summary>
		public List<int> PrefixIndexes
		{
			[System.Diagnostics.DebuggerStepThrough()]
			get { return m_prefixIndexes; }
			[System.Diagnostics.DebuggerStepThrough()]
			private set { m_prefixIndexes = value; }
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="MenuItem"/> class with the specified text and result.
		/// </summary>
		/// <param name="text">The item text.</param>
		/// <param name="result">The value of a <see cref="MessageBoxEx"/> result.</param>
		public MenuItem(string text, object result)
		{
			// Must be created before Text is assigned below, because the Text setter calls
			// SetPrefix, which clears this list.
			this.PrefixIndexes = new List<int>();

			this.Image = null;
			this.ImageAlign = HorizontalAlignment.Left;
			this.TextImageRelation = MessageBoxTextImageRelation.Overlay;
			this.Enabled = true;
			this.Multiline = false;

			// Transparent colours and null gradients mean "not set": the render methods then use
			// the matching colours from MenuItemRenderArgs.
			this.ForeColor = Color.Transparent;
			this.BackColor = Color.Transparent;
			this.BackColorGradient = null;
			this.SelectedForeColor = Color.Transparent;
			this.SelectedBackColor = Color.Transparent;
			this.SelectedBackColorGradient = null;

			this.Height = -1;
			this.Result = result;
			this.Text = text;
		}

		/// <summary>
		/// Initializes or replaces item data.
		/// </summary>
		/// <param name="text">The item text.</param>
		/// <param name="result">The value of a <see cref="MessageBoxEx"/> result.</param>
		public void Set(string text, object result)
		{
			// Reassigning Text reparses the markers, so the old prefix indexes are replaced.
			this.Text = text;
			this.Result = result;
		}

		/// <summary>
		/// Removes each single '&amp;' and records the index of the character after it;
		/// "&amp;&amp;" becomes a literal '&amp;'. For example, "&amp;Yes" gives "Yes" with index
		/// [0], "A&amp;&amp;B" gives "A&amp;B" with no index, and "Ok&amp;" gives "Ok" with no
		/// index.
		/// </summary>
		private string SetPrefix(string text)
		{
			int idx = 0;
			this.PrefixIndexes.Clear();
			while ((idx = text.IndexOf('&', idx)) != -1)
			{
				// After the removal, idx points at the character that followed the '&'.
				text = text.Remove(idx, 1);
				// A trailing '&' is dropped without recording an index.
				if (idx >= text.Length)
				{
					break;
				}
				if (text.Substring(idx, 1) != "&")
				{
					this.PrefixIndexes.Add(idx++);
				}
				else
				{
					// The second '&' of a pair is kept and skipped, so it is neither underlined
					// nor treated as the start of another marker.
					++idx;
				}
			}
			return text;
		}

		/// <summary>
		/// Raises the OnRender event.
		/// </summary>
		/// <param name="e">A <see cref="MenuItemRenderArgs"/> that hold event data.</param>
		public virtual void OnRender(MenuItemRenderArgs e)
		{
			// The disabled overlay is drawn last, so it covers both the background and the
			// content.
			this.OnRenderBackground(e);
			this.OnRenderContent(e);
			if (!this.Enabled)
			{
				this.OnRenderDisabled(e);
			}
		}

		/// <summary>
		/// Raises the OnRenderBackground event.
		/// </summary>
		/// <param name="e">A <see cref="MenuItemRenderArgs"/> that hold event data.</param>
		protected virtual void OnRenderBackground(MenuItemRenderArgs e)
		{
			Color backColor = this.BackColor == Color.Transparent ? e.BackColor : this.BackColor;
			Color backColorSelected = this.SelectedBackColor == Color.Transparent ? e.SelectedBackColor : this.SelectedBackColor;
			// When neither the item nor the args give a selected back colour, the fore colour is
			// used, so a selected item shows inverted colours.
			if (backColorSelected == Color.Transparent)
			{
				backColorSelected = this.ForeColor == Color.Transparent ? e.ForeColor : this.ForeColor;
			}
			GradientColor backGradient = this.BackColorGradient == null ? e.BackColorGradient : this.BackColorGradient;
			GradientColor backGradientSelected = this.SelectedBackColorGradient == null ? e.SelectedBackColorGradient : this.SelectedBackColorGradient;
			int n = e.ItemIndex;
			int last = e.ItemsCount - 1;
			// Scale relative to 96 DPI, e.g. 1.5 at 144 DPI, which makes the solid-fill corner
			// radius below 7 px.
			float scale = e.Graphics.DpiX / 96f;

			GradientColor bg = e.Selected ? backGradientSelected : backGradient;
			if (bg != null && bg.CanDraw)
			{
				// The clip read here is restored after the gradient is drawn, and the using block
				// disposes it.
				using (Region regCurrent = e.Graphics.Clip)
				{
					RoundedCornerStyles rnd = RoundedCornerStyles.None;
					// Only the first item rounds its top corners, and only when no title sits
					// above it. The last item rounds its bottom corners. A lone item with no title
					// gets all four.
					if (n == 0 && !e.HasTitle)
					{
						rnd = RoundedCornerStyles.TopLeft | RoundedCornerStyles.TopRight;
					}
					if (n == last)
					{
						rnd |= RoundedCornerStyles.BottomLeft | RoundedCornerStyles.BottomRight;
					}
					using (Region rgn = GraphicsEx.RoundedRegion(e.Bounds.X, e.Bounds.Y, e.Bounds.Width, e.Bounds.Height, (int)(scale * 2), rnd))
					{
						// Intersecting with the current clip keeps the gradient inside the area
						// the caller allowed.
						rgn.Intersect(regCurrent);
						e.Graphics.Clip = rgn;
						bg.Draw(e.Graphics, e.Bounds);
					}
					e.Graphics.Clip = regCurrent;
				}
			}
			else
			{
				using (Brush b = new SolidBrush(e.Selected ? backColorSelected : backColor))
				{
					if (n == last && n == 0 && !e.HasTitle)
					{
						e.Graphics.FillRoundedRectangle(b, e.Bounds, (int)(scale * 5), RoundedCornerStyles.TopLeft | RoundedCornerStyles.TopRight | RoundedCornerStyles.BottomLeft | RoundedCornerStyles.BottomRight);
					}
					else if (n == 0 && !e.HasTitle)
					{
						e.Graphics.FillRoundedRectangle(b, e.Bounds, (int)(scale * 5), RoundedCornerStyles.TopLeft | RoundedCornerStyles.TopRight);
					}
					else if (n == last)
					{
						e.Graphics.FillRoundedRectangle(b, e.Bounds, (int)(scale * 5), RoundedCornerStyles.BottomLeft | RoundedCornerStyles.BottomRight);
					}
					else
					{
						e.Graphics.FillRectangle(b, e.Bounds);
					}
				}
			}
		}

		/// <summary>
		/// Raises the OnRenderContent event.
		/// </summary>
		/// <param name="e">A <see cref="MenuItemRenderArgs"/> that hold event data.</param>
		protected virtual void OnRenderContent(MenuItemRenderArgs e)
		{
			float scale = e.Graphics.DpiX / 96f;
			Color foreColor = this.ForeColor == Color.Transparent ? e.ForeColor : this.ForeColor;
			Color foreColorSelected = this.SelectedForeColor == Color.Transparent ? e.SelectedForeColor : this.SelectedForeColor;
			if (foreColorSelected == Color.Transparent)
			{
				// Mirrors the background fallback: with no selected fore colour, the back colour
				// is used for selected text.
				foreColorSelected = this.BackColor == Color.Transparent ? e.BackColor : this.BackColor;
			}

			Rectangle textBounds;
			Rectangle imageBounds;

			int marginWidth = (int)(MARGIN * scale);

			Rectangle marginedBounds = e.Bounds;
			marginedBounds.Inflate(-marginWidth, 0);

			Size textSize = marginedBounds.Size;
			Size imageSize = this.Image != null ? this.Image.Size : Size.Empty;

			// With Overlay, text and image share the whole margined area. Otherwise the text is
			// measured within the width left after the image, and this size drives the layout
			// below.
			if (this.TextImageRelation != MessageBoxTextImageRelation.Overlay)
			{
				textSize = e.Graphics.MeasureString(this.Text, e.Font, marginedBounds.Width - imageSize.Width, this.Multiline);
			}

			GetImageTextBounds(marginedBounds, marginWidth, imageSize, textSize, e.TextAlign, this.ImageAlign, out textBounds, out imageBounds);
			if (this.Image != null)
			{
				// Centres the image vertically in its bounds. Horizontally it sits at the left
				// edge, the right edge (the full slack is added) or the centre (half the slack).
				int vMarginWidth = (imageBounds.Height - this.Image.Height) / 2;
				int x = imageBounds.Left;

				if (this.ImageAlign != HorizontalAlignment.Left)
				{
					int hMarginWidth = (imageBounds.Width - this.Image.Width);
					if (this.ImageAlign == HorizontalAlignment.Center)
					{
						hMarginWidth /= 2;
					}
					x += hMarginWidth;
				}
				// Passes the colour of the image's top-left pixel to this DrawImage overload.
				e.Graphics.DrawImage(this.Image, x, imageBounds.Top + vMarginWidth, this.Image.GetPixel(0, 0));
			}

			StringFormat format = new StringFormat();
			format.Alignment = e.TextAlign == System.Windows.Forms.HorizontalAlignment.Center ? StringAlignment.Center : e.TextAlign == System.Windows.Forms.HorizontalAlignment.Left ? StringAlignment.Near : StringAlignment.Far;
			// Multiline text is shrunk to its measured height and centred vertically by hand.
			// Single-line text is centred through LineAlignment instead.
			if (this.Multiline)
			{
				Size sz = e.Graphics.MeasureString(this.Text, e.Font, textBounds.Width, true);
				if (sz.Height < textBounds.Height)
				{
					textBounds.Y += (textBounds.Height - sz.Height) / 2;
					textBounds.Height = sz.Height;
				}
			}
			else
			{
				format.LineAlignment = StringAlignment.Center;
			}

			using (Brush b = new SolidBrush(e.Selected ? foreColorSelected : foreColor))
			{
				e.Graphics.DrawString(this.Text, e.Font, b, textBounds, format);

				// Underlines are drawn by redrawing each prefix character, in an underlined copy
				// of the font, over the text already drawn.
				if (!MessageBoxEx.Settings.NoPrefix && this.PrefixIndexes.Count > 0)
				{
					Font f = new Font(e.Font.Name, e.Font.Size, e.Font.Style | FontStyle.Underline);
					string[] texts = new string[]{this.Text};

					if (this.Multiline)
					{
						// Line breaks are removed when splitting, so the line lengths add up to
						// the Text offsets minus the break characters. The loop below subtracts
						// those characters from each prefix index.
						texts = this.Text.Replace("\r","").Split('\n');
					}

					int indexBase = 0;
					int index = 0;
					int firstIndex = 0;

					for (int i = 0; i < texts.Length; i++)
					{

						Size sz = e.Graphics.MeasureString(texts[i], e.Font, textBounds.Width, true);
						int lineWidth = sz.Width;
						index += texts[i].Length;

						// indexBase is not reset per line, so each prefix index is drawn once, on
						// the first line whose cumulative length passes it.
						for (; indexBase < this.PrefixIndexes.Count; ++indexBase)
						{
							int pos = this.PrefixIndexes[indexBase];
							int startIndex = 0;
							int length = pos;
							// Counts the '\r' and '\n' characters before the prefix and lowers pos
							// by that count. For "Ok\r\nCancel" with indexes [0,4], index 4
							// becomes pos 2.
							while (startIndex >= 0 && length > 0)
							{
								startIndex = this.Text.IndexOfAny(new char[]{'\r','\n'}, startIndex, length);
								if (startIndex >= 0)
								{
									++startIndex;
									--pos;
									length = this.PrefixIndexes[indexBase] - startIndex;
								}
							}
							if (index <= pos)
							{
								break;
							}
							// firstIndex is the total length of the earlier lines, so pos -
							// firstIndex is the position within this line.
							string s = texts[i].Substring(0, pos - firstIndex);
							string c = texts[i].Substring(pos - firstIndex, 1);
							Size sz2 = e.Graphics.MeasureString(s, e.Font, textBounds.Width, true);
							int startWith = sz2.Width;

							Rectangle r = textBounds;

							if (e.TextAlign == HorizontalAlignment.Left)
							{
								r.X = textBounds.X + startWith;
							}

							if (e.TextAlign == HorizontalAlignment.Center)
							{
								// Centred lines start half the unused width in; right-aligned
								// lines start the whole unused width in. The prefix character's
								// width within the line is then added.
								r.X = (r.Width - lineWidth) / 2 + textBounds.X + startWith;
							}

							if (e.TextAlign == HorizontalAlignment.Right)
							{
								r.X = (r.Width - lineWidth) + textBounds.X + startWith;
							}

							r.Width = e.Graphics.MeasureString(c, e.Font, textBounds.Width, true).Width;
							if (i != 0)
							{
								// Assumes the lines split the text box height evenly.
								r.Y += i * (r.Height / texts.Length);
							}
							e.Graphics.DrawString(c, f, b, r, format);
						}
						firstIndex += texts[i].Length;
					}
					f.Dispose();
				}
			}
			format.Dispose();

			if (MessageBoxEx.Settings.AutoDefaultButton)
			{
				// The dashed rectangle marks the item whose Result matches the default result. Two
				// nulls count as a match.
				if (((e.DefaultResult == null && this.Result == null) || (e.DefaultResult != null && e.DefaultResult.Equals(this.Result))))
				{
					using (Pen p = new Pen(e.Selected ? foreColorSelected : foreColor, 1))
					{
						p.DashStyle = System.Drawing.Drawing2D.DashStyle.Dash;
						Rectangle rcClip = e.Bounds;
						// Shrinking by one pixel keeps the pen's right and bottom edges inside the
						// bounds. Items after the first also give up their top pixel.
						rcClip.Width -= 1;
						rcClip.Height -= 1;
						if (e.ItemIndex > 0)
						{
							rcClip.Y += 1;
							rcClip.Height -= 1;
						}
						rcClip.Inflate(-(int)(scale * 4), -(int)(scale * 4));
						e.Graphics.DrawRectangle(p, rcClip);
					}
				}
			}
		}

		/// <summary>
		/// Raises the OnRenderDisabled event.
		/// </summary>
		/// <param name="e">A <see cref="MenuItemRenderArgs"/> that hold event data.</param>
		protected virtual void OnRenderDisabled(MenuItemRenderArgs e)
		{
			// Color.FromArgb with this value gives partly transparent white, blended over the
			// whole item after its content is drawn.
			e.Graphics.BlendRect(e.Bounds, Color.FromArgb(unchecked((int)0x80FFFFFF)));
		}

		/// <summary>
		/// The accessors are synchronized on the instance, so adding and removing handlers from
		/// different threads are serialized.
		/// </summary>
		internal event EventHandler Invalidated
		{
			[System.Diagnostics.DebuggerStepThrough()]
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			add
			{
				m_invalidated = (EventHandler)System.Delegate.Combine(m_invalidated, value);
			}
			[System.Diagnostics.DebuggerStepThrough()]
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			remove
			{
				m_invalidated = (EventHandler)System.Delegate.Remove(m_invalidated, value);
			}
		}

		/// <summary>
		/// Induces a paint message for the item.
		/// </summary>
		public void Invalidate()
		{
			// Handlers run on the calling thread before Invalidate returns.
			if (this.m_invalidated != null)
			{
				this.m_invalidated(this, EventArgs.Empty);
			}
		}

		/// <summary>
		/// Splits the margined bounds into text and image areas by TextImageRelation. With Overlay
		/// or any other relation, both areas stay equal to the full bounds.
		/// </summary>
		private void GetImageTextBounds(Rectangle bounds, int marginWidth, Size imageSize, Size textSize, HorizontalAlignment textAlign, HorizontalAlignment imageAlign, out Rectangle textBounds, out Rectangle imageBounds)
		{
			int offset = 0;
			textBounds = bounds;
			imageBounds = bounds;
			switch (this.TextImageRelation)
			{
			case MessageBoxTextImageRelation.ImageBeforeText:
				offset = imageSize.Width + marginWidth;
				textBounds.X += offset;
				textBounds.Width -= offset;
				switch (textAlign)
				{
				case HorizontalAlignment.Left:
					imageBounds.Width = imageSize.Width;
					break;

				case HorizontalAlignment.Center:
					// Example: bounds width 200, image 16, margin 4 and text 60 give text width
					// 180 and image width 16 + 60 = 76. Right-aligned, the image then ends 4 px
					// before the centred text, which starts at 20 + 60 = 80.
					imageBounds.Width = imageSize.Width + ((textBounds.Width - textSize.Width) / 2);
					break;

				case HorizontalAlignment.Right:
					// The image area ends just before the right-aligned text and its margin.
					imageBounds.Width -= (textSize.Width + marginWidth);
					break;
				}
				if (imageBounds.Width < 0)
				{
					imageBounds.Width = imageSize.Width;
				}
				break;

			case MessageBoxTextImageRelation.TextBeforeImage:
				textBounds.Width -= (imageSize.Width + marginWidth);
				switch (textAlign)
				{
				case HorizontalAlignment.Left:
					offset = (textSize.Width + marginWidth);
					break;

				case HorizontalAlignment.Center:
					offset = marginWidth + textSize.Width + ((textBounds.Width - textSize.Width) / 2);
					break;

				case HorizontalAlignment.Right:
					offset = imageBounds.Width - imageSize.Width;
					break;
				}
				// If the text leaves too little room, the image is pushed to the right edge of the
				// bounds. Example: width 200 with text 60, margin 4 and Left alignment gives
				// offset 64, which leaves 136 px.
				if ((imageBounds.Width - offset) < imageSize.Width)
				{
					offset = imageBounds.Width - imageSize.Width;
				}
				imageBounds.X += offset;
				imageBounds.Width -= offset;
				break;
			}
		}
	}
}

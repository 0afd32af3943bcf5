using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;

namespace Renvaren.Drawing
{
	/// <summary>
	/// Drawing helpers: rounded shapes, alpha blending, text measuring and transparent images.
	/// </summary>
	public static class GraphicsEx
	{
		/// <summary>
		/// Creates a region of the rectangle whose corners named by <paramref name="corners"/> are
		/// rounded with the given radius.
		/// </summary>
		public static Region RoundedRegion(int x, int y, int width, int height, int radius, RoundedCornerStyles corners)
		{
			int d = Math.Min(2 * radius, Math.Min(width, height));
			if (d <= 0 || corners == RoundedCornerStyles.None)
				return new Region(new Rectangle(x, y, width, height));

			using (GraphicsPath path = new GraphicsPath())
			{
				if ((corners & RoundedCornerStyles.TopLeft) != 0)
					path.AddArc(x, y, d, d, 180, 90);
				else
					path.AddLine(x, y, x, y);

				if ((corners & RoundedCornerStyles.TopRight) != 0)
					path.AddArc(x + width - d, y, d, d, 270, 90);
				else
					path.AddLine(x + width, y, x + width, y);

				if ((corners & RoundedCornerStyles.BottomRight) != 0)
					path.AddArc(x + width - d, y + height - d, d, d, 0, 90);
				else
					path.AddLine(x + width, y + height, x + width, y + height);

				if ((corners & RoundedCornerStyles.BottomLeft) != 0)
					path.AddArc(x, y + height - d, d, d, 90, 90);
				else
					path.AddLine(x, y + height, x, y + height);

				path.CloseFigure();
				return new Region(path);
			}
		}

		/// <summary>
		/// Fills a rectangle whose corners named by <paramref name="corners"/> are rounded.
		/// </summary>
		public static void FillRoundedRectangle(this Graphics g, Brush brush, Rectangle rc, int radius, RoundedCornerStyles corners)
		{
			using (Region rgn = RoundedRegion(rc.X, rc.Y, rc.Width, rc.Height, radius, corners))
			{
				g.FillRegion(brush, rgn);
			}
		}

		/// <summary>
		/// Blends the colour over the rectangle by the colour's alpha.
		/// </summary>
		public static void BlendRect(this Graphics g, Rectangle rc, Color color)
		{
			using (Brush b = new SolidBrush(color))
			{
				g.FillRectangle(b, rc);
			}
		}

		/// <summary>
		/// Measures the text in whole pixels, trailing spaces included and without the padding
		/// that DrawString adds around it, so that the widths of parts of a line add up; multiline
		/// text wraps at the given width.
		/// </summary>
		public static Size MeasureString(this Graphics g, string text, Font font, int width, bool multiline)
		{
			using (StringFormat format = (StringFormat)StringFormat.GenericTypographic.Clone())
			{
				format.FormatFlags |= StringFormatFlags.MeasureTrailingSpaces;
				if (!multiline)
					format.FormatFlags |= StringFormatFlags.NoWrap;
				SizeF size = g.MeasureString(text, font, width, format);
				return new Size((int)Math.Ceiling(size.Width), (int)Math.Ceiling(size.Height));
			}
		}

		/// <summary>
		/// Draws the image at its own size, with the pixels of the given colour left transparent.
		/// </summary>
		public static void DrawImage(this Graphics g, Image image, int x, int y, Color transparentColor)
		{
			using (ImageAttributes attr = new ImageAttributes())
			{
				attr.SetColorKey(transparentColor, transparentColor);
				g.DrawImage(image, new Rectangle(x, y, image.Width, image.Height), 0, 0, image.Width, image.Height, GraphicsUnit.Pixel, attr);
			}
		}
	}
}

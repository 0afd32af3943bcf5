using System;
using System.Drawing;
using System.Runtime.InteropServices;
using Renvaren.Drawing;

namespace Renvaren.CoreDraw
{
	/// <summary>
	/// Screen copy, blending and blitting for <see cref="OffScreenBitmap"/>. Like
	/// <see cref="OffScreenGraphics"/>, each call works on the native RGB 565 bitmap on the device
	/// and on the managed Bitmap elsewhere.
	/// </summary>
	internal static class ExtendDraw
	{
		/// <summary>
		/// Blends colors[i] over rects[i], by each colour's alpha, in order. Only the part of each
		/// rectangle inside <paramref name="bounds"/> and the bitmap is changed.
		/// </summary>
		public static void BlendRects(OffScreenBitmap bitmap, Rectangle bounds, Rectangle[] rects, Color[] colors)
		{
			Rectangle area = Rectangle.Intersect(bounds, new Rectangle(0, 0, bitmap.Width, bitmap.Height));

			if (bitmap.Image != null)
			{
				using (Graphics g = Graphics.FromImage(bitmap.Image))
				{
					g.SetClip(area);
					for (int i = 0; i < rects.Length; i++)
						g.BlendRect(rects[i], colors[i]);
				}
				return;
			}

			// Native RGB 565 pixels: each channel moves toward the colour by alpha / 256.
			for (int i = 0; i < rects.Length; i++)
			{
				Rectangle r = Rectangle.Intersect(rects[i], area);
				int a = colors[i].A;
				int cr = colors[i].R >> 3, cg = colors[i].G >> 2, cb = colors[i].B >> 3;
				for (int y = r.Top; y < r.Bottom; y++)
				{
					IntPtr row = (IntPtr)(bitmap.Scan0.ToInt64() + (long)y * bitmap.Stride);
					for (int x = r.Left; x < r.Right; x++)
					{
						int p = (ushort)Marshal.ReadInt16(row, x * 2);
						int pr = p >> 11, pg = (p >> 5) & 0x3F, pb = p & 0x1F;
						pr += ((cr - pr) * a) >> 8;
						pg += ((cg - pg) * a) >> 8;
						pb += ((cb - pb) * a) >> 8;
						Marshal.WriteInt16(row, x * 2, (short)((pr << 11) | (pg << 5) | pb));
					}
				}
			}
		}

		/// <summary>
		/// Copies the screen area <paramref name="rc"/> to the top-left corner of the bitmap.
		/// </summary>
		public static void CopyScreen(OffScreenBitmap bitmap, Rectangle rc)
		{
			if (bitmap.Image != null)
			{
				using (Graphics g = Graphics.FromImage(bitmap.Image))
				{
					g.CopyFromScreen(rc.Location, Point.Empty, rc.Size);
				}
				return;
			}

			IntPtr hScreenDC = OffScreenGraphics.GetDC(IntPtr.Zero);
			try
			{
				IntPtr hOldObj;
				IntPtr hImageDC = OffScreenGraphics.CreateImageDC(hScreenDC, bitmap.HBitmap, out hOldObj);
				OffScreenGraphics.BitBlt(hImageDC, 0, 0, rc.Width, rc.Height, hScreenDC, rc.X, rc.Y, OffScreenGraphics.SRCCOPY);
				OffScreenGraphics.SelectObject(hImageDC, hOldObj);
				OffScreenGraphics.DeleteDC(hImageDC);
			}
			finally
			{
				OffScreenGraphics.ReleaseDC(IntPtr.Zero, hScreenDC);
			}
		}

		/// <summary>
		/// Copies the source graphics, from (x, y), into the destination rectangle.
		/// </summary>
		public static void BitBlt(Graphics dst, Rectangle rc, Graphics src, int x, int y)
		{
			IntPtr hDst = dst.GetHdc();
			IntPtr hSrc = src.GetHdc();
			try
			{
				OffScreenGraphics.BitBlt(hDst, rc.X, rc.Y, rc.Width, rc.Height, hSrc, x, y, OffScreenGraphics.SRCCOPY);
			}
			finally
			{
				src.ReleaseHdc(hSrc);
				dst.ReleaseHdc(hDst);
			}
		}
	}
}

/*
 * Supplies a Graphics that draws into an OffScreenBitmap and copies such a bitmap onto another
 * Graphics, branching in each case on whether the bitmap has a managed Image. For the native form,
 * a memory device context compatible with the screen is made, the bitmap handle is selected into
 * it, and the object it displaced is kept. That object must be selected back before the context is
 * deleted, which Dispose and both DrawImage methods do. For the managed form, the framework's own
 * Graphics and DrawImage calls are used. Instances come only from FromVirtualImage, since both
 * constructors are private.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.Runtime.InteropServices;
using Renvaren.Controls.MessageBox;

namespace Renvaren.CoreDraw
{
	internal class OffScreenGraphics : IDisposable
	{
		[DllImport("coredll.dll", EntryPoint="CreateCompatibleDC", CharSet=CharSet.Unicode)]
		private static extern IntPtr CreateCompatibleDC(IntPtr hdc);
		
		[DllImport("coredll.dll", EntryPoint="DeleteDC", CharSet=CharSet.Unicode)]
		internal static extern bool DeleteDC(IntPtr hdc);	
	
		[DllImport("coredll.dll", EntryPoint="GetDC", CharSet=CharSet.Unicode)]
		internal static extern IntPtr GetDC(IntPtr hWnd);
		
		[DllImport("coredll.dll", EntryPoint="ReleaseDC", CharSet=CharSet.Unicode)]
		internal static extern int ReleaseDC(IntPtr hWnd, IntPtr hDC);
		
		[DllImport("coredll.dll", EntryPoint="SelectObject", CharSet=CharSet.Unicode)]
		internal static extern IntPtr SelectObject(IntPtr hdc, IntPtr hgdiobj);	
	
		[DllImport("coredll.dll", EntryPoint="BitBlt", CharSet=CharSet.Unicode)]
		internal static extern bool BitBlt(IntPtr hdcDest, int nXDest, int nYDest, int nWidth, int nHeight, IntPtr hdcSrc, int nXSrc, int nYSrc, int dwRop);
		
		[DllImport("coredll.dll", EntryPoint="StretchBlt", CharSet=CharSet.Unicode)]
		private static extern bool StretchBlt(IntPtr hdcDest, int nXOriginDest, int nYOriginDest, int nWidthDest, int nHeightDest, IntPtr hdcSrc, int nXOriginSrc, int nYOriginSrc, int nWidthSrc, int nHeightSrc, int dwRop);
		
		internal const int SRCCOPY = 0x00CC0020;

		private bool m_bDisposed = false;
		private Graphics m_graphics;
		private IntPtr m_hDC;
		private IntPtr m_hOldObj;

		/// <summary>
		/// Takes ownership of a memory context that already has the bitmap selected. The Graphics
		/// is built on that context, so it must be disposed before the context is deleted.
		/// </summary>
		private OffScreenGraphics(IntPtr hDC, IntPtr hOldObj)
		{
			m_bDisposed = false;

			m_hDC = hDC;
			m_hOldObj = hOldObj;
			m_graphics = Graphics.FromHdc(hDC);
		}
		
		private OffScreenGraphics(Graphics gr)
		{
			m_bDisposed = false;

			m_hDC = IntPtr.Zero;
			m_hOldObj = IntPtr.Zero;
			m_graphics = gr;
		}

		~OffScreenGraphics()
		{
			Dispose(false);
		}

		#region IDisposable Members

		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}

		/// <summary>
		/// The Graphics is disposed only on an explicit Dispose, but the context is restored and
		/// deleted on both paths. Disposed is raised once, by the first call, which may come from
		/// the finalizer.
		/// </summary>
		protected virtual void Dispose(bool disposing)
		{
			if (m_bDisposed)
				return;
			
			if (disposing)
			{
				if (m_graphics != null)
					m_graphics.Dispose();
				
				m_graphics = null;
			}
			
			if (m_hDC != IntPtr.Zero)
			{
				SelectObject(m_hDC, m_hOldObj);
				DeleteDC(m_hDC);
			}
			
			m_bDisposed = true;

			OnDisposed(EventArgs.Empty);
		}

		public bool IsDisposed
		{
			get { return m_bDisposed; }
		}

		public event EventHandler Disposed;

		protected virtual void OnDisposed(EventArgs e)
		{
			if (Disposed != null)
				Disposed(this, e);
		}

		#endregion
		
		public static OffScreenGraphics FromVirtualImage(OffScreenBitmap image)
		{
			if (image == null)
				throw new ArgumentNullException("image");
			
			IntPtr hDC;
			IntPtr hOldObj;

			if (image.Image == null)
			{
				// The screen context serves only as a template for the compatible memory context
				// and is released straight away; the memory context keeps working after that.
				hDC = GetDC(IntPtr.Zero);
				if (hDC == IntPtr.Zero)
					throw new System.OutOfMemoryException();
			
				hOldObj = IntPtr.Zero;
				IntPtr hImageDC = CreateImageDC(hDC, image.HBitmap, out hOldObj);
				ReleaseDC(IntPtr.Zero, hDC);
				
				return new OffScreenGraphics(hImageDC, hOldObj);
			}
			else
			{
				Graphics gr = Graphics.FromImage(image.Image);
				return new OffScreenGraphics(gr);
			}
		}
			
		public static void DrawImage(Graphics gr, OffScreenBitmap image, int x, int y)
		{
			if (image == null)
				throw new ArgumentNullException("image");
			
			if (image.Image == null)
			{
				// The target's handle is released in the finally block even when CreateImageDC
				// throws. The whole bitmap is copied unscaled to x, y.
				IntPtr hDC = gr.GetHdc();

				try
				{
					IntPtr hOldObj = IntPtr.Zero;
					IntPtr hImageDC = OffScreenGraphics.CreateImageDC(hDC, image.HBitmap, out hOldObj);
					OffScreenGraphics.BitBlt(hDC, x, y, image.Width, image.Height, hImageDC, 0, 0, OffScreenGraphics.SRCCOPY);
					hOldObj = OffScreenGraphics.SelectObject(hImageDC, hOldObj);
					OffScreenGraphics.DeleteDC(hImageDC);
				}
				finally
				{
					if (hDC != IntPtr.Zero)
						gr.ReleaseHdc(hDC);
				}
			}
			else
			{
				gr.DrawImage(image.Image, x, y);
			}
		}
		
		public static void DrawImage(Graphics gr, OffScreenBitmap image, Rectangle dstRect, Rectangle srcRect)
		{
			if (image == null)
				throw new ArgumentNullException("image");
			
			if (image.Image == null)
			{
				IntPtr hDC = gr.GetHdc();

				try
				{
					IntPtr hOldObj = IntPtr.Zero;
					IntPtr hImageDC = OffScreenGraphics.CreateImageDC(hDC, image.HBitmap, out hOldObj);

					// Copies srcRect of the bitmap into dstRect, scaling when their sizes differ.
					// Both rectangles are in pixels, as in the managed branch.
					OffScreenGraphics.StretchBlt(hDC, dstRect.X, dstRect.Y, dstRect.Width, dstRect.Height, hImageDC, srcRect.X, srcRect.Y, srcRect.Width, srcRect.Height, OffScreenGraphics.SRCCOPY);

					hOldObj = OffScreenGraphics.SelectObject(hImageDC, hOldObj);
					OffScreenGraphics.DeleteDC(hImageDC);
				}
				finally
				{
					if (hDC != IntPtr.Zero)
						gr.ReleaseHdc(hDC);
				}
			}
			else
			{
				gr.DrawImage(image.Image, dstRect, srcRect, GraphicsUnit.Pixel);
			}
		}
		
		public System.Drawing.Graphics Graphics
		{
			get 
			{ 
				return m_graphics; 
			}
		}

		#region Internal Stuff

		/// <summary>
		/// Returns a new memory context holding hBitmap and hands back the object it replaced. The
		/// caller owns the context and must select hOldObj back and then call DeleteDC. A zero
		/// context is reported as OutOfMemoryException.
		/// </summary>
		internal static IntPtr CreateImageDC(IntPtr hDC, IntPtr hBitmap, out IntPtr hOldObj)
		{
			IntPtr hImageDC = OffScreenGraphics.CreateCompatibleDC(hDC);
			if (hImageDC == IntPtr.Zero)
				throw new OutOfMemoryException();
			
			hOldObj = OffScreenGraphics.SelectObject(hImageDC, hBitmap);
			return hImageDC;
		}
		#endregion

	}
}

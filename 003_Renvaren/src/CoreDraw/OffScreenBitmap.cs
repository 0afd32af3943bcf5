/*
 * Provides a pixel buffer for off-screen drawing, in one of two forms chosen once in the
 * constructor. On Pocket PC it reserves virtual memory, commits just enough for a top-down 16-bit
 * bitmap and wraps that memory in a native bitmap handle exposed as HBitmap, leaving Image null.
 * Elsewhere it creates a managed Bitmap and leaves HBitmap zero, so callers test Image for null to
 * tell the forms apart. Lock and Unlock give raw access to a managed bitmap's bits, and Dispose
 * frees the handle, the committed pages and the reservation.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.Runtime.InteropServices;
using Renvaren.Controls.MessageBox;

namespace Renvaren.CoreDraw
{
	internal class OffScreenBitmap : IDisposable
	{
		
		[DllImport("coredll.dll", EntryPoint="VirtualAlloc", CharSet=CharSet.Unicode)]
		private static extern IntPtr VirtualAlloc(IntPtr lpAddress, int dwSize, int flAllocationType, int flProtect);                
		
		[DllImport("coredll.dll", EntryPoint="VirtualFree", CharSet=CharSet.Unicode)]
		private static extern bool VirtualFree(IntPtr lpAddress, int dwSize, int dwFreeType);         

		[DllImport("coredll.dll", EntryPoint="CreateBitmapFromPointer", CharSet=CharSet.Unicode)]
		private static extern IntPtr CreateBitmapFromPointer(ref BITMAPINFO pbmi, int iStride, IntPtr pvBits);
		
		[DllImport("coredll.dll", EntryPoint="DeleteObject", CharSet=CharSet.Unicode)]
		private static extern bool DeleteObject(IntPtr hObject);		
		
		/// <summary>
		/// Smallest reservation made, 2 MiB. Images needing less still reserve this much but commit
		/// only their own size.
		/// </summary>
		private const int MIN_RESERVESIZE = 2 * 1024 * 1024;
		private const int PAGE_READWRITE = 0x04;
		private const int MEM_COMMIT = 0x1000;
		private const int MEM_RESERVE = 0x2000;
		private const int MEM_DECOMMIT = 0x4000;
		private const int MEM_RELEASE = 0x8000;
		private const int PAGE_NOACCESS = 0x01;
		private const int BI_BITFIELDS = 0x00000003;
		
		private struct BITMAPINFOHEADER
		{
			public int  biSize;
			public int  biWidth;
			public int  biHeight;
			public short biPlanes;
			public short biBitCount;
			public int  biCompression;
			public int  biSizeImage;
			public int  biXPelsPerMeter;
			public int  biYPelsPerMeter;
			public int  biClrUsed;
			public int  biClrImportant;
		}

		private struct BITMAPINFO
		{		
			public BITMAPINFOHEADER bmiHeader;
			public int mask1;
			public int mask2;
			public int mask3;
		}
		
		/// <summary>
		/// Granularity used to round large reservations up: 64 KiB.
		/// </summary>
		private static int PAGE_SIZE = 64 * 1024;
		private bool m_bDisposed = false;
		private int m_imageSize;
		private int m_stride;
		private Bitmap m_image;
		private BitmapData m_bitmapData;
		private IntPtr m_pVirtMem = IntPtr.Zero;
		private Size m_size = Size.Empty;
		private IntPtr m_scan0 = IntPtr.Zero;
		private IntPtr m_hBitmap = IntPtr.Zero;
		public OffScreenBitmap(int width, int height)
		{
			if (Platform.IsPocketPC)
			{ 
				m_size = new Size(width, height);
				short bitCount = 16;
				// Row length in bytes, rounded up to a multiple of 4. For width 101, 101 * 16 =
				// 1616 bits, plus 31 and masked down gives 1632 bits, so 204 bytes; width 100
				// gives exactly 200.
				m_stride = (((width * bitCount) + 31) & ~31) / 8; // in number of bytes
				// 4-byte multiple in number of bytes
				BITMAPINFO info = new BITMAPINFO();
				info.bmiHeader.biSize = Marshal.SizeOf(typeof(BITMAPINFOHEADER));
				info.bmiHeader.biWidth = width;
				// A negative height makes the bitmap top-down, so the first row starts at the
				// committed address and later rows follow Stride bytes apart.
				info.bmiHeader.biHeight = -height;
				info.bmiHeader.biPlanes = 1;
				info.bmiHeader.biBitCount = bitCount;
				info.bmiHeader.biSizeImage = height * m_stride; 
				info.bmiHeader.biClrUsed = 0;
				info.bmiHeader.biClrImportant = 0;
				// BI_BITFIELDS makes the bitmap take its colour layout from the three masks below,
				// which split each 16-bit pixel into its colour fields in the same 565 layout that
				// Lock requests.
				info.bmiHeader.biCompression = BI_BITFIELDS;
				info.mask1 = 0xF800;
				info.mask2 = 0x7E0;
				info.mask3 = 0x1F;

				// A 240 by 320 image needs 320 * 480 = 153600 bytes, so it is raised to the
				// 2097152 minimum. A 1200 by 1000 image needs 2400000, above the minimum, so it is
				// rounded up to 37 pages of 65536, or 2424832 bytes.
				int nVirtReserveSize = info.bmiHeader.biSizeImage;	// Get the actual size of the bitmap _with_ the padding.

				// Round the size up to the nearest page.
				if (nVirtReserveSize > MIN_RESERVESIZE) 
					nVirtReserveSize = (nVirtReserveSize % PAGE_SIZE) == 0 ? nVirtReserveSize : (nVirtReserveSize / PAGE_SIZE + 1) * PAGE_SIZE;
				// If the reserve is smaller than our minimum virtual memory reserve, then increase it.
				if (nVirtReserveSize < MIN_RESERVESIZE) nVirtReserveSize = MIN_RESERVESIZE;

				// Reserve and commit the memory.
				m_pVirtMem = VirtualAlloc(IntPtr.Zero, nVirtReserveSize, MEM_RESERVE, PAGE_NOACCESS);
				// Reserving only claims address space with no access; a zero result becomes
				// OutOfMemoryException before any handle exists.
				if (m_pVirtMem == IntPtr.Zero) throw new System.OutOfMemoryException("Reserve pages.");

				// Commit the actual pages needed for the image.
				// Note that if there isn't enough RAM, we'll get an exception here, so you might
				// still want to try/catch around the call to VirtualAlloc.
				m_imageSize = info.bmiHeader.biSizeImage;	// The number of bytes we're committing.
				// Commits only the image bytes at the start of the reservation and makes them
				// writable. The returned address is the first pixel row, later reported as Scan0.
				m_scan0 = VirtualAlloc(m_pVirtMem, m_imageSize, MEM_COMMIT, PAGE_READWRITE);
				if (m_scan0 == IntPtr.Zero) throw new System.OutOfMemoryException("Commit pages.");

				// You can now use this IntPtr with the other CreateDIBSection, et. al. APIs
				// to create a bitmap that uses the memory.
				m_hBitmap = CreateBitmapFromPointer(ref info, m_stride, m_scan0);
			}
			else
			{
				// This format is used only if a Bitmap in the default format cannot be created:
				// 16-bit on Windows CE, 24-bit elsewhere.
				PixelFormat pixFormat = (Environment.OSVersion.Platform == PlatformID.WinCE) ? 
					PixelFormat.Format16bppRgb565 : PixelFormat.Format24bppRgb;

				try
				{
					m_image = new Bitmap(width, height);
				}
				catch (OutOfMemoryException)
				{
					m_image = new Bitmap(width, height, pixFormat);
				}
			}
		}

		~OffScreenBitmap()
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
		/// The managed Bitmap is cleaned up only on an explicit Dispose, and it is unlocked first
		/// if Lock was left open; native resources are freed on both paths. The handle is deleted
		/// before the pages it draws into are decommitted, and the whole reservation is then
		/// released with size 0. The flag makes later calls return at once.
		/// </summary>
		protected virtual void Dispose(bool disposing)
		{
			if (m_bDisposed)
				return;
			
			if (disposing)
				if (m_image != null)
				{
					if (m_bitmapData != null)
						m_image.UnlockBits(m_bitmapData);

					m_image.Dispose();
				}
			
			if (m_hBitmap != IntPtr.Zero)
				DeleteObject(m_hBitmap);
			
			if(m_scan0 != IntPtr.Zero)
				VirtualFree(m_scan0, m_imageSize, MEM_DECOMMIT);
			
			if(m_pVirtMem != IntPtr.Zero)
				VirtualFree(m_pVirtMem, 0, MEM_RELEASE);
			
			m_bDisposed = true;
		}

		public bool IsDisposed
		{
			get { return m_bDisposed; }
		}

		#endregion

		public IntPtr HBitmap
		{
			get
			{
				return m_hBitmap;
			}
		}

		public Bitmap Image
		{
			get
			{
				return m_image;
			}
		}

		/// <summary>
		/// Width and Height come from the managed Bitmap when there is one, otherwise from the size
		/// stored by the Pocket PC path.
		/// </summary>
		public int Width
		{
			get 
			{ 
				if (m_image != null)
					return m_image.Width;
				else
					return m_size.Width;
			}
		}
		
		public int Height
		{
			get 
			{ 
				if (m_image != null)
					return m_image.Height;
				else
					return m_size.Height;
			}
		}

		/// <summary>
		/// Between Lock and Unlock, Stride and Scan0 describe the locked data. Otherwise they
		/// return the values set for the native buffer, which stay 0 and IntPtr.Zero when a managed
		/// Bitmap backs the object.
		/// </summary>
		public int Stride
		{
			get 
			{
				if (m_bitmapData != null)
					return m_bitmapData.Stride;
				else
					return m_stride;
			}
		}

		public IntPtr Scan0
		{
			get 
			{
				if (m_bitmapData != null)
					return m_bitmapData.Scan0;
				else
					return m_scan0;
			}
		}
		
		/// <summary>
		/// Locks the whole managed Bitmap for reading and writing as 16-bit 565 pixels and keeps
		/// the lock data so that Stride and Scan0 point into it. On the native form it does
		/// nothing.
		/// </summary>
		public void Lock()
		{
			if (m_image != null)
			{
				// Lock the bitmap's bits.
				Rectangle rect = new Rectangle(0, 0, m_image.Width, m_image.Height);
				m_bitmapData = m_image.LockBits(rect,
					ImageLockMode.ReadWrite, PixelFormat.Format16bppRgb565);
			}
		}

		public void Unlock()
		{
			if (m_image != null)
				if (m_bitmapData != null)
					m_image.UnlockBits(m_bitmapData);
			
			// Clearing the lock data in every case returns Stride and Scan0 to their native values
			// and stops Dispose from unlocking a second time.
			m_bitmapData = null;
		}
	}
}

/*
 * Wraps native window calls so the same methods serve Windows CE and the desktop: SetWindowPos and
 * GetWindowLong pick the coredll.dll or user32.dll import on each call, based on the reported OS
 * platform. The static constructor decides once whether the device is a Pocket PC and caches the
 * answer for IsPocketPC. The helpers for the window of class HHTaskBar use imports from
 * coredll.dll only. HideTaskBar returns the bounds it found, so ShowTaskBar can later move the
 * window back.
 */
using System;
using System.Runtime.InteropServices;
using System.Text;
using System.Drawing;
using System.Windows.Forms;

namespace Renvaren.Controls.MessageBox
{
	internal static class Platform
	{
		#region Constants

		private const uint SPI_GETPLATFORMTYPE = 0x0101;

		private const uint SWP_NOSIZE = 0x0001;
		private const uint SWP_NOMOVE = 0x0002;
		private const uint SWP_NOACTIVATE = 0x0010;
		private const uint SWP_NOZORDER = 0x0004;

		private const uint WS_EX_TOPMOST = 0x00000008;
		private const int GWL_EXSTYLE = (-20);

		private const uint SHFS_SHOWSIPBUTTON = 0x0004;
		private const uint SHFS_HIDESIPBUTTON = 0x0008;

		private static bool m_isPocketPC = false;

		#endregion

		#region Struct RECT

		struct RECT
		{
			public int left;
			public int top;
			public int right;
			public int bottom;

			public Rectangle ToRectangle()
			{
				// RECT holds edges, so width and height are differences: left 0 and right 240 give
				// width 240.
				return new System.Drawing.Rectangle(left, top, right - left, bottom - top);
			}
		}

		#endregion
		#region Constructors

		[DllImport("Coredll.dll", EntryPoint = "SystemParametersInfoW", CharSet = CharSet.Unicode)]
		private static extern int SystemParametersInfo4Strings(
			uint uiAction,
			uint uiParam,
			StringBuilder pvParam,
			uint fWinIni
			);

		[DllImport("coredll.dll", EntryPoint = "SetWindowPos", CharSet = CharSet.Unicode)]
		private static extern bool SetWindowPos_CE(
			IntPtr hWnd,
			IntPtr hWndInsertAfter,
			int X,
			int Y,
			int cx,
			int cy,
			uint uFlags
			);

		[DllImport("user32.dll", EntryPoint = "SetWindowPos", CharSet = CharSet.Unicode)]
		private static extern bool SetWindowPos_DSK(
			IntPtr hWnd,
			IntPtr hWndInsertAfter,
			int X,
			int Y,
			int cx,
			int cy,
			uint uFlags);

		/// <summary>
		/// The platform check runs on every call, not once, so a single binary can call either
		/// library.
		/// </summary>
		private static bool SetWindowPos(
			IntPtr hWnd,
			IntPtr hWndInsertAfter,
			int X,
			int Y,
			int cx,
			int cy,
			uint uFlags)
		{
			if (Environment.OSVersion.Platform == PlatformID.WinCE)
			{
				return SetWindowPos_CE(hWnd, hWndInsertAfter, X, Y, cx, cy, uFlags);
			}
			else
			{
				return SetWindowPos_DSK(hWnd, hWndInsertAfter, X, Y, cx, cy, uFlags);
			}
		}

		[DllImport("coredll.dll", EntryPoint = "GetWindowLong", CharSet = CharSet.Unicode)]
		private static extern uint GetWindowLong_CE(IntPtr hWnd, int nIndex);

		[DllImport("user32.dll", EntryPoint = "GetWindowLong", CharSet = CharSet.Unicode)]
		private static extern uint GetWindowLong_DSK(IntPtr hWnd, int nIndex);

		private static uint GetWindowLong(IntPtr hWnd, int nIndex)
		{
			if (Environment.OSVersion.Platform == PlatformID.WinCE)
				return GetWindowLong_CE(hWnd, nIndex);
			else
				return GetWindowLong_DSK(hWnd, nIndex);
		}


		[DllImport("coredll.dll")]
		private static extern IntPtr FindWindow(string lpClassName, string lpWindowName);

		[DllImport("coredll.dll")]
		private static extern int MoveWindow(IntPtr hwnd, int X, int Y, int nWidth,
				int nHeight, bool bRepaint);

		[DllImport("coredll.dll")]
		private static extern int GetWindowRect(IntPtr hWnd, ref RECT lpRect);

		[DllImport("aygshell.dll")]
		private static extern uint SHFullScreen(IntPtr hwndRequester, uint dwState);

		static Platform()
		{
			// Off CE the flag is set to false without querying, because SystemParametersInfoW is
			// imported only from coredll.dll.
			if (Environment.OSVersion.Platform == PlatformID.WinCE)
			{
				m_isPocketPC = GetPocketPC();
			}
			else
			{
				m_isPocketPC = false;
			}
		}


		#endregion

		#region Properties

		internal static bool IsPocketPC
		{
			get { return m_isPocketPC; }
		}


		#endregion

		#region Methods

		private static bool GetPocketPC()
		{
			// The capacity of 50 is passed as uiParam so the call knows the buffer size. The
			// comparison with "PocketPC" ignores case.
			StringBuilder sb = new StringBuilder(50);
			SystemParametersInfo4Strings(
				SPI_GETPLATFORMTYPE,
				(uint)sb.Capacity,
				sb,
				0
				);

			return string.Compare(sb.ToString(), "PocketPC", true) == 0;
		}

		internal static bool SetBounds(IntPtr hWnd, Rectangle r)
		{
			// SWP_NOZORDER makes the call ignore hWndInsertAfter, so only position and size
			// change. SWP_NOACTIVATE keeps focus where it is.
			return SetWindowPos(hWnd, IntPtr.Zero, r.X, r.Y, r.Width, r.Height, SWP_NOZORDER | SWP_NOACTIVATE);
		}

		internal static bool GetTopMost(IntPtr hWnd)
		{
			uint retval = GetWindowLong(hWnd, GWL_EXSTYLE);
			// The window counts as topmost only when the WS_EX_TOPMOST bit is set in its extended
			// style.
			return (retval & WS_EX_TOPMOST) == WS_EX_TOPMOST;
		}

		internal static bool SetTopMost(IntPtr hWnd, bool topMost)
		{
            // SWP_NOMOVE and SWP_NOSIZE make the zero coordinates irrelevant. Only the z-order
            // changes, to HWND_TOPMOST (-1) or HWND_NOTOPMOST (-2).
            return SetWindowPos(hWnd, topMost ? HWND_TOPMOST : HWND_NOTOPMOST, 0, 0, 0, 0, SWP_NOMOVE | SWP_NOSIZE | SWP_NOACTIVATE);
		}


		internal static void ShowTaskBar(Rectangle bounds)
		{
			// The stored X, Y and height are restored, but the width is always the full screen
			// width. Nothing happens if the window is not found.
			IntPtr hwnd = FindWindow("HHTaskBar", "");
			if (hwnd != IntPtr.Zero)
			{
				MoveWindow(hwnd,
						bounds.X,
						bounds.Y,
						Screen.PrimaryScreen.Bounds.Width,
						bounds.Height,
						false);
			}
		}

		/// <summary>
		/// The window keeps its X, width and height but moves to Y equal to the screen bottom,
		/// which puts it below the visible area. Returns Rectangle.Empty when the window is not
		/// found; OverlayForm checks for this before restoring.
		/// </summary>
		internal static Rectangle HideTaskBar()
		{
			Rectangle taskBarRect = Rectangle.Empty;

			IntPtr hwnd = FindWindow("HHTaskBar", "");
			if (hwnd != IntPtr.Zero)
			{
				RECT r = new RECT();
				GetWindowRect(hwnd, ref r);
				taskBarRect = r.ToRectangle();

				MoveWindow(hwnd,
						taskBarRect.X,
						Screen.PrimaryScreen.Bounds.Bottom,
						taskBarRect.Width,
						taskBarRect.Height,
						false);
			}

			return taskBarRect;
		}

		private static IntPtr HWND_TOP = new IntPtr(0);
		private static IntPtr HWND_TOPMOST = new IntPtr(-1);
		private static IntPtr HWND_NOTOPMOST = new IntPtr(-2);
		private static IntPtr HWND_BOTTOM = new IntPtr(1);

		internal static bool SendBackTaskBar()
		{
			IntPtr hwnd = FindWindow("HHTaskBar", "");
			if (hwnd != IntPtr.Zero)
			{
				// HWND_BOTTOM (1) puts the window at the bottom of the z-order. Returns false when
				// the window is absent.
				return SetWindowPos(hwnd, HWND_BOTTOM, 0, 0, 0, 0, SWP_NOMOVE | SWP_NOSIZE | SWP_NOACTIVATE);
			}

			return false;
		}

		internal static uint ShowSip(IntPtr hwnd, bool visible)
		{
			// Off Pocket PC this returns 0 without calling SHFullScreen from aygshell.dll.
			if (IsPocketPC)
			{
				return SHFullScreen(hwnd, visible ? SHFS_SHOWSIPBUTTON : SHFS_HIDESIPBUTTON);
			}

			return 0;
		}

		#endregion
	}
}

/*
 * Reads the phone's identity once, in the static constructor, through TAPI. The constructor opens
 * a TAPI session and walks the line devices until it finds the one named as the cellular line. It
 * opens that line and reads its general info and address caps into static fields, which the
 * properties then return unchanged. Query allocates and grows the native buffer that each TAPI
 * call fills. Text pulls a UTF-16 string out of a filled buffer by its size and offset fields. The
 * line and the session are closed before the constructor ends, so nothing stays open after the
 * values are read.
 */
using System;
using System.Runtime.InteropServices;
using System.Text;

namespace Renvaren.Phone.TAPI
{
	/// <summary>
	/// The phone's identity, read once from the cellular line through TAPI: lineGetGeneralInfo
	/// gives the manufacturer, model, revision, IMEI (serial number) and IMSI (subscriber number),
	/// lineGetAddressCaps the line's phone number. Without a cellular line all are empty.
	/// </summary>
	internal static class PhoneInfo
	{
		/// <summary>
		/// The range offered to lineNegotiateAPIVersion; TAPI_CURRENT_VERSION is also the version
		/// asked of lineInitializeEx.
		/// </summary>
		private const int TAPI_LOW_VERSION = 0x00010004;
		private const int TAPI_CURRENT_VERSION = 0x00020000;
		private const int EXT_VERSION = 0x00010000;
		/// <summary>
		/// With this option lineInitializeEx takes no callback, so the callback argument is passed
		/// as IntPtr.Zero.
		/// </summary>
		private const int LINEINITIALIZEEXOPTION_USEEVENT = 2;
		private const int LINECALLPRIVILEGE_NONE = 1;
		private const int LINEMEDIAMODE_DATAMODEM = 0x10;
		private const string CELLTSP_LINENAME = "Cellular Line";

		/// <summary>
		/// Byte offsets of the size fields (each followed by its offset field) of the strings read
		/// from LINEDEVCAPS, LINEADDRESSCAPS and LINEGENERALINFO.
		/// </summary>
		private const int LINEDEVCAPS_LINENAME = 32;
		private const int LINEADDRESSCAPS_ADDRESS = 16;
		private const int LINEGENERALINFO_MANUFACTURER = 12;
		private const int LINEGENERALINFO_MODEL = 20;
		private const int LINEGENERALINFO_REVISION = 28;
		private const int LINEGENERALINFO_SERIALNUMBER = 36;
		private const int LINEGENERALINFO_SUBSCRIBERNUMBER = 44;

		[StructLayout(LayoutKind.Sequential)]
		private struct LINEINITIALIZEEXPARAMS
		{
			public int dwTotalSize;
			public int dwNeededSize;
			public int dwUsedSize;
			public int dwOptions;
			public IntPtr hEvent;
			public int dwCompletionKey;
		}

		[StructLayout(LayoutKind.Sequential)]
		private struct LINEEXTENSIONID
		{
			public int dwExtensionID0;
			public int dwExtensionID1;
			public int dwExtensionID2;
			public int dwExtensionID3;
		}

		[DllImport("coredll.dll")]
		private static extern int lineInitializeEx(out IntPtr hLineApp, IntPtr hInstance, IntPtr lpfnCallback, [MarshalAs(UnmanagedType.LPWStr)] string lpszFriendlyAppName, out int dwNumDevs, ref int dwAPIVersion, ref LINEINITIALIZEEXPARAMS lpLineInitializeExParams);

		[DllImport("coredll.dll")]
		private static extern int lineNegotiateAPIVersion(IntPtr hLineApp, int dwDeviceID, int dwAPILowVersion, int dwAPIHighVersion, out int dwAPIVersion, out LINEEXTENSIONID lpExtensionID);

		[DllImport("coredll.dll")]
		private static extern int lineNegotiateExtVersion(IntPtr hLineApp, int dwDeviceID, int dwAPIVersion, int dwExtLowVersion, int dwExtHighVersion, out int dwExtVersion);

		[DllImport("coredll.dll")]
		private static extern int lineGetDevCaps(IntPtr hLineApp, int dwDeviceID, int dwAPIVersion, int dwExtVersion, IntPtr lpLineDevCaps);

		[DllImport("coredll.dll")]
		private static extern int lineOpen(IntPtr hLineApp, int dwDeviceID, out IntPtr hLine, int dwAPIVersion, int dwExtVersion, IntPtr dwCallbackInstance, int dwPrivileges, int dwMediaModes, IntPtr lpCallParams);

		[DllImport("coredll.dll")]
		private static extern int lineGetAddressCaps(IntPtr hLineApp, int dwDeviceID, int dwAddressID, int dwAPIVersion, int dwExtVersion, IntPtr lpAddressCaps);

		[DllImport("coredll.dll")]
		private static extern int lineClose(IntPtr hLine);

		[DllImport("coredll.dll")]
		private static extern int lineShutdown(IntPtr hLineApp);

		[DllImport("cellcore.dll")]
		private static extern int lineGetGeneralInfo(IntPtr hLine, IntPtr lpLineGeneralInfo);

		/// <summary>
		/// Each stays empty unless the static constructor finds and opens a cellular line; a single
		/// failed read leaves only its own field empty.
		/// </summary>
		private static string s_manufacturer = string.Empty;
		private static string s_model = string.Empty;
		private static string s_revision = string.Empty;
		private static string s_imei = string.Empty;
		private static string s_imsi = string.Empty;
		private static string s_phoneNumber = string.Empty;

		static PhoneInfo()
		{
			IntPtr lineApp = IntPtr.Zero;
			IntPtr line = IntPtr.Zero;
			try
			{
				// TAPI reads dwTotalSize to know how much of the struct it may use.
				LINEINITIALIZEEXPARAMS p = new LINEINITIALIZEEXPARAMS();
				p.dwTotalSize = Marshal.SizeOf(p);
				p.dwOptions = LINEINITIALIZEEXOPTION_USEEVENT;
				int count;
				int version = TAPI_CURRENT_VERSION;
				if (lineInitializeEx(out lineApp, IntPtr.Zero, IntPtr.Zero, "Renvaren", out count, ref version, ref p) != 0)
					return;

				// Device IDs run from 0 to count - 1; a device whose API version can't be
				// negotiated, or whose line name differs, is skipped.
				for (int device = 0; device < count; device++)
				{
					int api;
					LINEEXTENSIONID extensionID;
					if (lineNegotiateAPIVersion(lineApp, device, TAPI_LOW_VERSION, TAPI_CURRENT_VERSION, out api, out extensionID) != 0)
						continue;
					// Query runs the lambda before it returns, so the captured device is still the
					// current one.
					byte[] caps = Query(b => lineGetDevCaps(lineApp, device, api, 0, b));
					if (Text(caps, LINEDEVCAPS_LINENAME) != CELLTSP_LINENAME)
						continue;

					int ext;
					// A failure here ends the constructor at once: no later device is tried, and
					// every field stays empty.
					if (lineNegotiateExtVersion(lineApp, device, api, EXT_VERSION, EXT_VERSION, out ext) != 0
						|| lineOpen(lineApp, device, out line, api, ext, IntPtr.Zero, LINECALLPRIVILEGE_NONE, LINEMEDIAMODE_DATAMODEM, IntPtr.Zero) != 0)
						return;

					IntPtr openLine = line;
					byte[] info = Query(b => lineGetGeneralInfo(openLine, b));
					s_manufacturer = Text(info, LINEGENERALINFO_MANUFACTURER);
					s_model = Text(info, LINEGENERALINFO_MODEL);
					s_revision = Text(info, LINEGENERALINFO_REVISION);
					s_imei = Text(info, LINEGENERALINFO_SERIALNUMBER);
					s_imsi = Text(info, LINEGENERALINFO_SUBSCRIBERNUMBER);
					// Address 0 of the line; its caps hold the phone number.
					s_phoneNumber = Text(Query(b => lineGetAddressCaps(lineApp, device, 0, api, ext, b)), LINEADDRESSCAPS_ADDRESS);
					return;
				}
			}
			catch
			{
				// A device without TAPI or a cellular line leaves the identity empty.
			}
			finally
			{
				// Runs after every return and after an exception. The line is closed before the
				// TAPI session it belongs to is shut down.
				if (line != IntPtr.Zero)
					lineClose(line);
				if (lineApp != IntPtr.Zero)
					lineShutdown(lineApp);
			}
		}

		/// <summary>
		/// Calls TAPI with a buffer whose dwTotalSize is set, again with a larger one while the
		/// call needs more, and returns the filled buffer, or null when the call fails.
		/// </summary>
		private static byte[] Query(Func<IntPtr, int> call)
		{
			// The first try. A call that needs more reports its size, and the loop tries again
			// with that size: needed 1500 gives a second call with a 1500-byte buffer.
			int size = 1024;
			while (true)
			{
				IntPtr p = Marshal.AllocHGlobal(size);
				try
				{
					// Zeroing leaves every size field at 0 where the call writes nothing, and Text
					// then returns an empty string. dwTotalSize goes in the first four bytes.
					Marshal.Copy(new byte[size], 0, p, size);
					Marshal.WriteInt32(p, 0, size);
					if (call(p) != 0)
						return null;
					// dwNeededSize, the second field of the buffer.
					int needed = Marshal.ReadInt32(p, 4);
					if (needed <= size)
					{
						// The managed copy is taken before the finally block frees the native
						// memory.
						byte[] buffer = new byte[size];
						Marshal.Copy(p, buffer, 0, size);
						return buffer;
					}
					size = needed;
				}
				finally
				{
					Marshal.FreeHGlobal(p);
				}
			}
		}

		/// <summary>
		/// The UTF-16 string whose byte size and offset stand at the given field.
		/// </summary>
		private static string Text(byte[] buffer, int sizeField)
		{
			if (buffer == null)
				return string.Empty;
			// The offset counts from the start of the buffer. With size 8 at offset 200, Text
			// reads four UTF-16 units and trims the trailing NULs.
			int size = BitConverter.ToInt32(buffer, sizeField);
			int offset = BitConverter.ToInt32(buffer, sizeField + 4);
			return size == 0 ? string.Empty : Encoding.Unicode.GetString(buffer, offset, size).TrimEnd('\0');
		}

		public static string Manufacturer { get { return s_manufacturer; } }
		public static string Model { get { return s_model; } }
		public static string Revision { get { return s_revision; } }
		public static string IMEI { get { return s_imei; } }
		public static string IMSI { get { return s_imsi; } }
		public static string PhoneNumber { get { return s_phoneNumber; } }

		/// <summary>
		/// The first three digits of the IMSI.
		/// </summary>
		public static MCC MCC
		{
			get
			{
				int mcc;
				// An IMSI such as "310150..." gives (MCC)310. One shorter than three characters,
				// or whose first three characters don't parse as a number, gives MCC.Unknown.
				if (s_imsi.Length >= 3 && int.TryParse(s_imsi.Substring(0, 3), out mcc))
					return (MCC)mcc;
				return MCC.Unknown;
			}
		}
	}
}

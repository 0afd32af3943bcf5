/*
 * Wraps the native phone call log. Open obtains a handle that is shared through a reference count,
 * Count and Entries read through that handle by seeking, and Close or Dispose releases it. Each
 * record is read by GetNextEntry into a CALLLOGENTRY and turned into an Entry, whose times pass
 * through FILETIME.Ticks. Reading depends on the log's current position, so every accessor needs a
 * successful Open first and a full read must start with Reset.
 */
using System;
using System.Runtime.InteropServices;

namespace Renvaren
{
	namespace Phone.CallHistory
	{
		public class Wrapper: IDisposable
		{
			#region Public native structure types

			[StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
			public struct CALLLOGENTRY
			{
				public int cbSize;
				public FILETIME ftStartTime;
				public FILETIME ftEndTime;
				public IOM iom;
				public CallFlags callFlags;
				public CALLERIDTYPE cidt;
				[MarshalAs(UnmanagedType.LPWStr)]
				public string pszNumber;
				[MarshalAs(UnmanagedType.LPWStr)]
				public string pszName;
				[MarshalAs(UnmanagedType.LPWStr)]
				public string pszNameType;
				[MarshalAs(UnmanagedType.LPWStr)]
				public string pszNote;

				/// <summary>
				/// Sets cbSize to the marshaled size of the struct so the native reader knows the
				/// size of the buffer it fills.
				/// </summary>
				public static CALLLOGENTRY Create()
				{
					return new CALLLOGENTRY() { cbSize = Marshal.SizeOf(typeof(CALLLOGENTRY)) };
				}
			}

			[StructLayout(LayoutKind.Sequential)]
			public struct FILETIME
			{
				private Int32 low;
				private Int32 high;

				/// <summary>
				/// Converts the stored UTC file time to local time, then joins the two halves. low
				/// is masked to 32 bits so that a negative Int32 such as -1 contributes 0xFFFFFFFF
				/// instead of sign-extending over high. A fixed offset is then added before the
				/// value is used as DateTime ticks.
				/// </summary>
				public long Ticks
				{
					get
					{
						FILETIME localTime = new FILETIME();
						FileTimeToLocalFileTime(ref this, ref localTime);
						return 504911232000000000L + (((long)localTime.high << 32) | (localTime.low & 0xFFFFFFFFL));
					}
				}
			}
			#endregion

			#region Public native enum types
			public enum IOM
			{
				IOM_MISSED = 0,
				IOM_INCOMING,
				IOM_OUTGOING
			}

			public enum CallFlags
			{
				Outgoing = 0x00000001,
				Connected = 0x00000002,
				Ended = 0x00000004,
				Roam = 0x00000008
			}

			public enum CALLERIDTYPE
			{
				CALLERIDTYPE_UNAVAILABLE = 0,
				CALLERIDTYPE_BLOCKED,
				CALLERIDTYPE_AVAILABLE
			}

			public enum CALLLOGSEEK
			{
				CALLLOGSEEK_BEGINNING = 2,
				CALLLOGSEEK_END = 4
			}
			#endregion

			#region Dll imports
			[DllImport("phone.dll")]
			public static extern int PhoneOpenCallLog(out IntPtr ph);

			[DllImport("phone.dll")]
			public static extern int PhoneCloseCallLog(IntPtr ph);

			[DllImport("phone.dll")]
			public static extern int PhoneGetCallLogEntry(IntPtr ph, ref CALLLOGENTRY pentry);

			[DllImport("phone.dll")]
			public static extern int PhoneSeekCallLog(IntPtr ph, CALLLOGSEEK seek, int iRecord, out int piRecord);

			[DllImport("phone.dll")]
			public static extern int PhoneShowCallLog(int iCallLogFilter);

			[DllImport("coredll.dll")]
			public static extern int FileTimeToLocalFileTime(ref FILETIME fileTime, ref FILETIME localFileTime);
			#endregion

			#region Local members
			private IntPtr _Handle = IntPtr.Zero;
			private int _Count = -1;
			private int _ReferenceCount = 0;
			private Entry[] _Entries = null;
			#endregion

			#region Destructor
			~Wrapper()
			{
				Dispose(false);
			}

			public void Dispose()
			{
				Dispose(true);
				GC.SuppressFinalize(this);
			}

			/// <summary>
			/// Closes the handle whatever the reference count is, so Dispose or finalization ends
			/// every outstanding Open at once.
			/// </summary>
			private void Dispose(bool disposing)
			{
				if (_Handle != IntPtr.Zero)
				{
					PhoneCloseCallLog(_Handle);
					_Handle = IntPtr.Zero;
				}

				_Entries = null;
			}
			#endregion

			#region Open & close
			/// <summary>
			/// If a handle already exists, only the reference count goes up. Otherwise the log is
			/// opened, and a negative result or the value 1 counts as failure. A
			/// MissingMethodException from the import means the phone API is absent, and it is
			/// rethrown as InvalidOperationException.
			/// </summary>
			public bool Open()
			{
				if (_Handle != IntPtr.Zero)
				{
					_ReferenceCount++;
					return true;
				}

				int hr;
				try
				{
					hr = PhoneOpenCallLog(out _Handle);
				}
				catch (System.MissingMethodException)
				{
					throw new System.InvalidOperationException("This operation requires the Windows Mobile Phone device.");
				}
				bool success = hr >= 0 && hr != 1;

				if (success)
				{
					_ReferenceCount++;
				}
				return success;
			}

			public void Close()
			{
				// Decrements only while a handle is open and releases the handle when the count
				// reaches zero, so each successful Open needs one Close.
				if (_Handle != IntPtr.Zero && ((_ReferenceCount -= 1) == 0))
				{
					Dispose(true);
				}
			}

			public bool Reset()
			{
				int iRecord;
				return PhoneSeekCallLog(_Handle, CALLLOGSEEK.CALLLOGSEEK_BEGINNING, 0, out iRecord) >= 0;
			}
			#endregion

			#region Accessors
			public int Count
			{
				get
				{
					int count;
					// Seeking to the end reports the index of the last record, so one is added: a
					// last index of 4 means 5 entries. This seek also leaves the read position at
					// the end.
					if (PhoneSeekCallLog(_Handle, CALLLOGSEEK.CALLLOGSEEK_END, 0, out count) < 0)
						return -1;

					count++;

					// A changed count drops the cached entries so that they are read again.
					if (_Count != count)
					{
						_Count = count;
						_Entries = null;
					}

					return _Count;
				}
			}

			public Entry[] Entries
			{
				get
				{
					int count = Count;
					if (count < 0)
						return null;

					if (_Entries != null)
						return _Entries;

					// Count left the position at the end, so the log must be rewound before
					// reading.
					if (!Reset())
						return null;

					Entry[] entries = new Entry[count];
					Entry entry;
					int n = 0;
					// Stops at count or at the first failed read, and any slots not reached stay
					// null.
					while (n < count && (entry = GetNextEntry()) != null)
					{
						entries[n] = entry;
						n++;
					}

					return entries;
				}
			}

			public Entry GetNextEntry()
			{
				int hr;
				CALLLOGENTRY entry = CALLLOGENTRY.Create();
				// Each call advances the log position. A negative result or 1 yields null, which
				// also ends the loop in Entries.
				return (hr = PhoneGetCallLogEntry(_Handle, ref entry)) < 0 || hr == 1 ? null : new Entry(entry);
			}
			#endregion
		}
	}
}

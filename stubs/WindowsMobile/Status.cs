// Stand-in for the Windows Mobile SDK's Microsoft.WindowsMobile.Status: only the members that
// 001_Renvaren calls. The values come from the registry under HKEY_LOCAL_MACHINE\System\State\Phone,
// as on the device; a timer that reads the registry raises Changed.
using System;
using System.Threading;
using Microsoft.Win32;

namespace Microsoft.WindowsMobile.Status
{
	public enum StatusComparisonType
	{
		AnyChange = 0
	}

	/// <summary>
	/// The system states that a <see cref="SystemState"/> can watch.
	/// </summary>
	public enum SystemProperty
	{
		PhoneSignalStrength,
		PhoneActiveCallCount,
		PhoneMissedCalls
	}

	public class ChangeEventArgs : EventArgs
	{
		internal ChangeEventArgs(object newValue)
		{
			NewValue = newValue;
		}

		public object NewValue { get; private set; }
	}

	public delegate void ChangeEventHandler(object sender, ChangeEventArgs args);

	/// <summary>
	/// Watches one registry value; Changed is raised when the value, masked by BitMask when that
	/// is set, changes.
	/// </summary>
	public class RegistryState : IDisposable
	{
		/// <summary>
		/// How often the registry is read, in milliseconds.
		/// </summary>
		private const int PollInterval = 100;

		private readonly string m_key;
		private readonly string m_valueName;
		private readonly Timer m_timer;
		private object m_lastValue;

		public RegistryState(string key, string valueName)
		{
			m_key = key;
			m_valueName = valueName;
			m_lastValue = Registry.GetValue(m_key, m_valueName, null);
			m_timer = new Timer(Poll, null, PollInterval, PollInterval);
		}

		public int BitMask { get; set; }
		public StatusComparisonType ComparisonType { get; set; }
		public object ComparisonValue { get; set; }

		public event ChangeEventHandler Changed;

		/// <summary>
		/// The value masked by BitMask when the value is a number and a mask is set.
		/// </summary>
		private object Masked(object value)
		{
			if (BitMask != 0 && value is int)
				return (int)value & BitMask;
			return value;
		}

		private void Poll(object state)
		{
			object value = Registry.GetValue(m_key, m_valueName, null);
			object last = m_lastValue;
			m_lastValue = value;
			if (Equals(Masked(value), Masked(last)))
				return;
			ChangeEventHandler changed = Changed;
			if (changed != null)
				changed(this, new ChangeEventArgs(Masked(value)));
		}

		public void Dispose()
		{
			m_timer.Dispose();
		}
	}

	/// <summary>
	/// The phone's system states, read from their registry values.
	/// </summary>
	public class SystemState : RegistryState
	{
		private const string PhoneKey = @"HKEY_LOCAL_MACHINE\System\State\Phone";

		private static readonly string[] ValueNames = { "Signal Strength", "Active Call Count", "Missed Call Count" };

		public SystemState(SystemProperty property) : base(PhoneKey, ValueNames[(int)property])
		{
		}

		private static int Number(string valueName)
		{
			return (int)Registry.GetValue(PhoneKey, valueName, 0);
		}

		private static string Text(string valueName)
		{
			return (string)Registry.GetValue(PhoneKey, valueName, null);
		}

		public static int PhoneSignalStrength
		{
			get { return Number(ValueNames[(int)SystemProperty.PhoneSignalStrength]); }
		}

		public static int PhoneActiveCallCount
		{
			get { return Number(ValueNames[(int)SystemProperty.PhoneActiveCallCount]); }
		}

		public static int PhoneMissedCalls
		{
			get { return Number(ValueNames[(int)SystemProperty.PhoneMissedCalls]); }
		}

		public static string PhoneTalkingCallerNumber
		{
			get { return Text("Caller Number"); }
		}

		public static string PhoneIncomingCallerNumber
		{
			get { return Text("Incoming Caller Number"); }
		}

		public static string PhoneLastIncomingCallerNumber
		{
			get { return Text("Last Incoming Caller Number"); }
		}

		public static string PhoneCellBroadcast
		{
			get { return Text("Cell Broadcast"); }
		}

		public static bool PhoneMultiLine
		{
			get { return Number("Multiline") != 0; }
		}
	}
}

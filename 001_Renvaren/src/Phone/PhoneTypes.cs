using System;

namespace Renvaren.Phone
{
	/// <summary>
	/// The state of the phone radio. Off and On are the radio's native states.
	/// </summary>
	public enum PhoneDeviceState
	{
		NotPresent = -1,
		Off = 0,
		On = 1
	}

	/// <summary>
	/// The state of the WiFi radio. Off and On are the radio's native states.
	/// </summary>
	public enum WiFiState
	{
		NotPresent = -1,
		Off = 0,
		On = 1,
		Connecting = 2,
		Connected = 3
	}

	/// <summary>
	/// The state of the Bluetooth radio. Off, On and Visible are the radio's native states.
	/// </summary>
	public enum BluetoothState
	{
		NotPresent = -1,
		Off = 0,
		On = 1,
		Visible = 2
	}

	/// <summary>
	/// The bits of the phone's status word (the "Status" value under Phone.PhoneRegKeyPath).
	/// </summary>
	[Flags]
	public enum PhoneStatus
	{
		RadioOff = 0x10,
		RadioPresent = 0x20,
		ActiveDataCall = 0x40,
		AllValuesMask = ~0
	}

	public delegate void PhoneStatusChangedEventHandler(object sender, ChangedValEventArgs<PhoneStatus> e);
	public delegate void PhoneSignalStrengthChangedEventHandler(object sender, ChangedValEventArgs<int> e);
	public delegate void PhoneOperatorNameChangedEventHandler(object sender, ChangedValEventArgs<string> e);
	public delegate void PhoneActiveCallCountChangedEventHandler(object sender, ChangedValEventArgs<int> e);
	public delegate void PhoneMissedCallCountChangedEventHandler(object sender, ChangedValEventArgs<int> e);

	/// <summary>
	/// Windows error codes that the native calls return.
	/// </summary>
	internal enum WM
	{
		ERROR_SUCCESS = 0
	}
}

using System;
using Microsoft.WindowsMobile.Status;
using Microsoft.Win32;

namespace Renvaren.Phone
{
	#region WiFi

	/// <summary>
	/// Wraps the WiFi radio; state is read from the shared hardware-state registry value named
	/// Wifi.
	/// </summary>
	public class WiFi : RadioDevice
	{
		private const string WiFiRegVal = "Wifi";
		private const string NetConnectionsRegKey = @"HKEY_LOCAL_MACHINE\System\State\Connections\Network";

		public WiFi() : base(RadioDevice.rddWiFi)
		{
		}

		/// <summary>
		/// The base class watches the whole Wifi value, with no bit mask, so a change in any bit is
		/// reported.
		/// </summary>
		internal override RegistryState GetDeviceRegState()
		{
			return new RegistryState(HWStateRegKey, WiFiRegVal);
		}

		/// <summary>
		/// Static property for determination whether a WiFi device is present (eg. WiFi card is inserted).
		/// </summary>
		/// <value>
		/// True if present, false otherwise.
		/// </value>
		public static bool DevicePresent
		{
			get
			{
				return Init() && rddWiFi.Initialized;
			}
		}

		/// <summary>
		/// Gets or sets the state of the device. Only Off and On values can be set.
		/// </summary>
		/// <value>
		/// The state of the device.
		/// </value>
		/// <exception cref="System.ArgumentException">Only WiFiState.Off and WiFiState.On values are allowed.</exception>
		public static WiFiState DeviceState
		{
			get
			{
				// Returns 0 when the value is missing, so the checks below fall through to
				// presence detection.
				int i = (int)Registry.GetValue(HWStateRegKey, WiFiRegVal, 0);

				// Bit 2 means the radio is on. Within it, bit 16 (connected) outranks bit 8
				// (connecting). For example, 2|8|16 = 26 reads as Connected.
				if ((i & 2) != 0)
				{
					if ((i & 16) != 0)
						return WiFiState.Connected;
					else if ((i & 8) != 0)
						return WiFiState.Connecting;
					return WiFiState.On;
				}
				else if (!DevicePresent)
					return WiFiState.NotPresent;

				return WiFiState.Off;
			}
			set
			{
				// Only Off and On are accepted; the connected and connecting states are rejected
				// with an ArgumentException.
				if (value == WiFiState.Off || value == WiFiState.On)
					SetState(ref rddWiFi, (uint)value);
				else
					throw new ArgumentException("Only WiFiState.Off and WiFiState.On values are allowed.");
			}
		}

		/// <summary>
		/// Gets the name of the device driver.
		/// </summary>
		/// <value>The name of the device driver.</value>
		public static string DeviceName
		{
			get
			{
				// An empty string is returned when no device is present.
				if (!DevicePresent)
					return string.Empty;
				return rddWiFi.pszDeviceName;
			}
		}

		/// <summary>
		/// Gets the device friendly name.
		/// </summary>
		/// <value>The the device friendly name.</value>
		public static string DisplayName
		{
			get
			{
				if (!DevicePresent)
					return string.Empty;
				return rddWiFi.pszDisplayName;
			}
		}

		/// <summary>
		/// Gets the friendly name of the connected WiFi network.
		/// </summary>
		/// <value>The friendly name of connected WiFi network.</value>
		public static string ConnectedNetwork
		{
			get
			{
				if (DeviceState == WiFiState.Connected)
				{
					string name = DeviceName;
					if (!string.IsNullOrEmpty(name))
					{
						// The network name is only returned when the driver name ends with the
						// adapter name stored in the registry; otherwise an empty string is
						// returned.
						string s = (string)Registry.GetValue(NetConnectionsRegKey, "Adapters", string.Empty);
						if (!string.IsNullOrEmpty(s) && name.EndsWith(s))
						{
							return (string)Registry.GetValue(NetConnectionsRegKey, "Descriptions", string.Empty);
						}
					}
				}
				return string.Empty;
			}
		}
	}
	#endregion

	#region Bluetooth

	/// <summary>
	/// Wraps the Bluetooth radio; state is read from the shared hardware-state value named
	/// Bluetooth.
	/// </summary>
	public class Bluetooth : RadioDevice
	{
		private const string BluetoothRegVal = "Bluetooth";

		public Bluetooth() : base(RadioDevice.rddBluetooth)
		{
		}

		internal override RegistryState GetDeviceRegState()
		{
			return new RegistryState(HWStateRegKey, BluetoothRegVal);
		}

		/// <summary>
		/// Static property for determination whether a Bluetooth device is present (eg. bluetooth card is inserted).
		/// </summary>
		/// <value>
		/// True if present, false otherwise.
		/// </value>
		public static bool DevicePresent
		{
			get
			{
				return Init() && rddBluetooth.Initialized;
			}
		}

		/// <summary>
		/// Gets or sets the state of the Bluetooth device. Only Off and On values can be set.
		/// </summary>
		/// <value>
		/// The state of the device.
		/// </value>
		/// <exception cref="System.ArgumentException">BluetoothState.NotPresent value is not allowed.</exception> 
		public static BluetoothState DeviceState
		{
			get
			{
				int i = (int)Registry.GetValue(HWStateRegKey, BluetoothRegVal, 0);
				// Bit 2 (visible) is tested before bit 1 (on). For example, the value 3 reads as
				// Visible.
				if ((i & 2) != 0)
					return BluetoothState.Visible;
				else if ((i & 1) != 0)
					return BluetoothState.On;
				else if (!DevicePresent)
					return BluetoothState.NotPresent;

				return BluetoothState.Off;
			}
			set
			{
				// Every value except NotPresent, Visible included, is passed straight to SetState
				// as the native state.
				if (value != BluetoothState.NotPresent)
					SetState(ref rddBluetooth, (uint)value);
				else
					throw new ArgumentException("BluetoothState.NotPresent value is not allowed.");
			}
		}
	}
	#endregion
}

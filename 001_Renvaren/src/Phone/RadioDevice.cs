/*
 * Base class for radio devices such as phone, Bluetooth and Wi-Fi. A one-time static scan of the
 * native wireless device list keeps the last descriptor seen for each radio type, and each
 * instance holds its own RDD copy, which it switches through ChangeRadioState. The
 * DeviceStateChanged event is bridged from a RegistryState that the subclass supplies; it is
 * created on the first subscription and disposed with the last one or on Dispose.
 */
using System;
using System.Runtime.InteropServices;

using Microsoft.WindowsMobile.Status;

namespace Renvaren.Phone
{
	public abstract class RadioDevice : IDisposable
	{
		#region Public methods
		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}
		#endregion

		#region Local Constants
		internal const string HWStateRegKey = @"HKEY_LOCAL_MACHINE\System\State\Hardware"; 
		#endregion

		#region Local Members
		internal static RDD rddPhone;
		internal static RDD rddBluetooth;
		internal static RDD rddWiFi;
		/// <summary>
		/// Null until the first scan, then caches the scan's outcome so the scan is never repeated.
		/// </summary>
		internal static bool? _Initialized = null;

		internal RDD _RDD;

		private RegistryState _DeviceRegState;
		#endregion

		#region Local methods
		internal abstract RegistryState GetDeviceRegState();
		#endregion

		#region Dll Imports
		/// <summary>
		/// These native functions are imported by ordinal rather than by name.
		/// </summary>
		[DllImport("ossvcs.dll", EntryPoint = "#276")]
		private static extern int GetWirelessDevices(out IntPtr pDevices, uint dwFlags);

		[DllImport("ossvcs.dll", EntryPoint = "#273")]
		private static extern int ChangeRadioState(ref RDD pDev, uint dwState, SAVEACTION sa);

		[DllImport("ossvcs.dll", EntryPoint = "#280")]
		private static extern int FreeDeviceList(IntPtr pRoot);
		#endregion

		#region Radio Device Enums & Structs
		internal enum RADIODEVTYPE
		{
			RADIODEVICES_WIFI = 1,
			RADIODEVICES_PHONE = 2,
			RADIODEVICES_BLUETOOTH = 3,
		}

		internal enum SAVEACTION
		{
			RADIODEVICES_DONT_SAVE = 0,
			RADIODEVICES_PRE_SAVE = 1,
			RADIODEVICES_POST_SAVE = 2,
		}

		/// <summary>
		/// Mirrors one node of the native device list; pNext points to the next node and is zero at
		/// the end.
		/// </summary>
		internal struct RDD
		{
			[MarshalAs(UnmanagedType.LPWStr)]
			public string pszDeviceName;
			[MarshalAs(UnmanagedType.LPWStr)]
			public string pszDisplayName;
			public uint dwState;
			public uint dwDesired;
			public RADIODEVTYPE DeviceType;
			public IntPtr pNext;

			public static RDD FromIntPtr(IntPtr ptr)
			{
				return (RDD)Marshal.PtrToStructure(ptr, typeof(RDD));
			}

			public bool Initialized
			{
				get
				{
					// A descriptor counts as set only when it has a device name, so a default RDD
					// reads as uninitialized.
					return !string.IsNullOrEmpty(pszDeviceName);
				}
			}
		}
		#endregion

		#region Internal methods
		static RadioDevice()
		{
			RenvarenLicenseMessage.ShowEvaluationMessage(typeof(RadioDevice), string.Empty);
		}

		internal RadioDevice(RDD rdd)
		{
			_RDD = rdd;
		}

		/// <summary>
		/// Stores the given descriptor and reports whether it has a device name. When it has none,
		/// the static scan runs first, and a failed scan returns false without storing anything.
		/// </summary>
		internal bool Init(RDD rdd)
		{
			if (!rdd.Initialized)
				if (!Init()) return false;

			_RDD = rdd;
			return rdd.Initialized;
		}

		internal static bool Init()
		{
			if (_Initialized.HasValue)
				return (bool)_Initialized;

			// Set to false before scanning so that an error or exception leaves a cached failure
			// instead of a later retry.
			_Initialized = false;

			IntPtr p = IntPtr.Zero;
			try
			{
				int hr = GetWirelessDevices(out p, 0);
				if (hr != (int)WM.ERROR_SUCCESS)
					return false;

				IntPtr ptr = p;
				RDD rdd;
				while (ptr != IntPtr.Zero)
				{
					// PtrToStructure copies the node, strings included, into managed fields, so
					// the stored copies stay readable after FreeDeviceList.
					rdd = RDD.FromIntPtr(ptr);
					switch (rdd.DeviceType)
					{
						case RADIODEVTYPE.RADIODEVICES_PHONE:
							rddPhone = rdd;
							break;
						case RADIODEVTYPE.RADIODEVICES_BLUETOOTH:
							rddBluetooth = rdd;
							break;
						case RADIODEVTYPE.RADIODEVICES_WIFI:
							rddWiFi = rdd;
							break;

						default:
							break;
					}

					ptr = rdd.pNext;
				}

				_Initialized = true;
			}
			catch
			{
			}
			finally
			{
				// The list is freed even when the walk throws. The empty catch swallows the error,
				// and the method then returns the cached false.
				if (p != IntPtr.Zero)
					FreeDeviceList(p);
			}

			return (bool)_Initialized;
		}

		internal static bool SetState(ref RDD rdd, uint state)
		{
			if (!Init())
				return false;

			// The new state is applied with PRE_SAVE. dwState is updated only on success, and
			// because rdd is passed by ref, the caller's copy, such as _RDD, sees the change.
			if (ChangeRadioState(ref rdd, state, SAVEACTION.RADIODEVICES_PRE_SAVE) != (int)WM.ERROR_SUCCESS)
				return false;

			rdd.dwState = state;
			return true;
		}

		protected bool SetState(int state)
		{
			return SetState(ref _RDD, (uint)state);
		}
		#endregion

		#region Destructor
		protected virtual void Dispose(bool disposing)
		{
			if (_DeviceRegState != null)
			{
				_DeviceRegState.Dispose();
				_DeviceRegState = null;
			}
		}
		#endregion

		#region Event System
		public event EventHandler DeviceStateChanged
		{
			add
			{
				// The first subscriber causes the subclass's registry watch to be created and
				// hooked; later subscribers only join the delegate list.
				if (_DeviceRegState == null)
				{
					_DeviceRegState = GetDeviceRegState();
					_DeviceRegState.Changed += OnDeviceStateChanged;
				}
				_DeviceStateChanged += value;
			}
			remove
			{
				// When the last handler is removed, the watch is unhooked and disposed so that no
				// registry notification stays alive without listeners.
				_DeviceStateChanged -= value;
				if (_DeviceStateChanged == null && _DeviceRegState != null)
				{
					_DeviceRegState.Changed -= OnDeviceStateChanged;
					_DeviceRegState.Dispose();
					_DeviceRegState = null;
				}
			}
		}
		event EventHandler _DeviceStateChanged;

		/// <summary>
		/// Replaces the registry change details with EventArgs.Empty and raises the event with this
		/// device as the sender.
		/// </summary>
		private void OnDeviceStateChanged(object sender, ChangeEventArgs args)
		{
			if (_DeviceStateChanged != null)
				_DeviceStateChanged(this, EventArgs.Empty);
		}
		#endregion
	}

	public class ChangedValEventArgs<T>
	{
		/// <summary>
		/// The constructor is internal, so only this assembly creates these arguments, and NewValue
		/// cannot be changed from outside.
		/// </summary>
		internal ChangedValEventArgs(T newVal)
		{
			NewValue = newVal;
		}

		public T NewValue { get; private set; }
	}
}

using System;
using Microsoft.WindowsMobile.Status;
using System.Runtime.InteropServices;
using Microsoft.Win32;
using Renvaren.Phone.TAPI;

namespace Renvaren.Phone
{
	#region Phone

	/// <summary>
	/// Wraps the phone radio: static members read the current state, and instance members own the
	/// change-notification registrations that Dispose releases.
	/// </summary>
	public class Phone : RadioDevice, IDisposable
	{
		/// <summary>
		/// Registry key shared by the status word and the operator name; also used by
		/// GetDeviceRegState for the radio state watcher.
		/// </summary>
		internal const string PhoneRegKeyPath = @"HKEY_LOCAL_MACHINE\System\State\Phone";
		private const string PhoneStatusRegValue = "Status";
		private const string PhoneOperatorNameRegValue = "Current Operator Name";
		
		public Phone() : base(RadioDevice.rddPhone)
		{
		}

		[DllImport("coredll.dll")]
		private static extern void keybd_event(byte bVk, byte bScan, uint dwFlags, uint dwExtraInfo);

		/// <summary>
		/// Field order and sizes must match the native connection-info layout, because cbSize is
		/// taken from this struct and passed by reference.
		/// </summary>
		[StructLayout(LayoutKind.Sequential)]
		private struct CONNMGR_CONNECTIONINFO
		{
			public int cbSize;
			public int dwParams;
			public int dwFlags;
			public int dwPriority;
			public int bExclusive;
			public int bDisabled;
			public Guid guidDestNet;
			public IntPtr hWnd;
			public int uMsg;
			public int lParam;
			public int ulMaxCost;
			public int ulMinRcvBw;
			public int ulMaxConnLatency;
		}

		[DllImport("cellcore.dll")]
		private static extern int ConnMgrEstablishConnection(ref CONNMGR_CONNECTIONINFO ci, ref IntPtr handle);

		[DllImport("cellcore.dll")]
		private static extern int ConnMgrReleaseConnection(IntPtr handle, int lCache);

		/// <summary>
		/// The handle of the connection that CellularConnection last established; the next
		/// assignment releases it.
		/// </summary>
		private static IntPtr _ConnectionHandle = IntPtr.Zero;

		#region Dispose
		/// <summary>
		/// Passing null to each Unregister method drops every handler in its list, so every
		/// registry or system state watcher is disposed before the base class runs its own cleanup.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			if (disposing)
			{
				UnregisterStatusChange(null);
				UnregisterSignalStrengthChange(null);
				UnregisterActiveCallCountChange(null);
				UnregisterMissedCallCountChange(null);
				UnregisterOperatorNameChange(null);
			}
			base.Dispose(disposing);
		}
		#endregion

		/// <summary>
		/// The base class watches this value to track the phone radio; only the RadioOff bit of the
		/// status word is compared, so changes in other status bits raise no radio-state change.
		/// </summary>
		internal override RegistryState GetDeviceRegState()
		{
			RegistryState s = new RegistryState(PhoneRegKeyPath, PhoneStatusRegValue);
			s.BitMask = (int)PhoneStatus.RadioOff;
			return s;
		}

		/// <summary>
		/// Static property for determination whether a phone device is present.
		/// </summary>
		/// <value>
		/// True if present, false otherwise.
		/// </value>
		public static bool DevicePresent
		{
			get
			{
				// Init() must succeed before rddPhone is read; if it fails, the short-circuit
				// stops the read and the device is reported as absent.
				return Init() && rddPhone.Initialized;
			}
		}

		/// <summary>
		/// Gets or sets the phone device state. Only On and Off values can be set.
		/// </summary>
		/// <value>
		/// The state of the device. 
		/// </value>
		/// <exception cref="System.ArgumentException">PhoneDeviceState.NotPresent value is not allowed.</exception>
		public static PhoneDeviceState DeviceState
		{
			get
			{
				// Status is read once, so both bit tests see the same snapshot of the status word.
				PhoneStatus s = Status;
				// A missing radio takes precedence: RadioOff is only looked at when RadioPresent
				// is set.
				if ((s & PhoneStatus.RadioPresent) == 0)
					return PhoneDeviceState.NotPresent;

				if ((s & PhoneStatus.RadioOff) == 0)
					return PhoneDeviceState.On;

				return PhoneDeviceState.Off;
			}
			set
			{
				// The enum value is passed straight through as the native state, so only values
				// the radio accepts may reach SetState.
				if (value != PhoneDeviceState.NotPresent)
					SetState(ref rddPhone, (uint)value);
				else
					throw new ArgumentException("PhoneDeviceState.NotPresent value is not allowed.");
			}
		}

		/// <summary>
		/// Gets or sets the cellular connection. Setting false ends the connection, setting true establishes it.
		/// </summary>
		/// <value>
		/// True if cellular connection is active, false otherwise.
		/// </value>
		public static bool CellularConnection
		{
			get
			{
				// Reports only whether a data call is active; this can differ from the result of
				// the last assignment.
				return (Status & PhoneStatus.ActiveDataCall) != 0;
			}
			set
			{
				IntPtr h = IntPtr.Zero;
				if (value == false)
				{
					// Ending the connection is done by simulating a key press with virtual key
					// 126, not by calling the connection manager.
					SendKeyEvent(126);
				}
				else
				{
					CONNMGR_CONNECTIONINFO ci = new CONNMGR_CONNECTIONINFO();
					// The size must be set from the marshalled layout, not the managed one; the
					// native side uses it to check the struct.
					ci.cbSize = Marshal.SizeOf(ci);
					ci.dwParams = 1;  //  CONNMGR_PARAM_GUIDDESTNET
					ci.dwFlags = 1;   //  CONNMGR_FLAG_PROXY_HTTP
					ci.dwPriority = 0x00008000;  //  CONNMGR_PRIORITY_USERINTERACTIVE
					// Destination network identifier used to request the connection.
					ci.guidDestNet = new Guid("{436EF144-B4FB-4863-A041-8F905A62C572}");
					// The return code is ignored, so a failed attempt is silent.
					ConnMgrEstablishConnection(ref ci, ref h);
				}
				if (_ConnectionHandle != IntPtr.Zero)
					ConnMgrReleaseConnection(_ConnectionHandle, 0);
				_ConnectionHandle = h;
			}
		}

		/// <summary>
		/// Sends a full key stroke: a press with flags 0, then a release with flag 2 (key up).
		/// Without the release the key would stay held down.
		/// </summary>
		private static void SendKeyEvent(byte vk)
		{
			// Press.
			keybd_event(vk, 0, 0, 0);
			// Release.
			keybd_event(vk, 0, 2, 0);
		}

		/// <summary>
		/// Field order and the LPWStr marshalling must match the native call-info structure; cbSize
		/// is taken from this layout.
		/// </summary>
		[StructLayout(LayoutKind.Sequential)]
		private struct PHONEMAKECALLINFO
		{
			public int cbSize;
			public int dwFlags;
			[MarshalAs(UnmanagedType.LPWStr)]
			public string pszDestAddress;
			[MarshalAs(UnmanagedType.LPWStr)]
			public string pszAppName;
			[MarshalAs(UnmanagedType.LPWStr)]
			public string pszCalledParty;
			[MarshalAs(UnmanagedType.LPWStr)]
			public string pszComment;
		};

		[DllImport("phone.dll")]
		private static extern int PhoneMakeCall(ref PHONEMAKECALLINFO ppmci);

		/// <summary>
		/// Makes the call to the specified number.
		/// </summary>
		/// <param name="number">The phone number.</param>
		/// <param name="name">The name of the caller.</param>
		/// <param name="prompt">If true, the system displays a prompt requiring user input before a call is made. If false, phone call will be made immediately.</param>
		/// <returns>True if the call was successfully made.</returns>
		/// <remarks>
		/// In device emulator, this function is not implemented correctly and the operating system may crash if an emulator is not focused.
		/// Make sure that emulator has focus or use the function only on physical devices.
		/// </remarks>
		/// <example>
		/// <code>
		/// <![CDATA[
		/// Phone.MakeCall("+1111111", "Caller Name", true);
		/// ]]>
		/// </code>
		/// </example> 
		public static bool MakeCall(string number, string name, bool prompt)
		{
			PHONEMAKECALLINFO mc = new PHONEMAKECALLINFO();
			mc.cbSize = Marshal.SizeOf(mc);
			// Exactly one of the two flags is set: 2 asks the user to confirm, 1 dials right away.
			mc.dwFlags = prompt ? 0x00000002 : 0x00000001;  //PHONEMAKECALL_PROMPT : PHONEMAKECALL_NOPROMPT;
			mc.pszDestAddress = number;
			// App name and comment are left null, so the native side gets null pointers for them.
			mc.pszAppName = null;
			mc.pszCalledParty = name;
			mc.pszComment = null;
			int r;
			// Any managed exception from the interop call, such as a missing export, is turned
			// into a failure result instead of being thrown.
			try
			{
				//the operating system may crash if PhoneMakeCall function fails
				r = PhoneMakeCall(ref mc);
			}
			catch
			{
				r = -1;
			}
			// Only a native return of 0 counts as success.
			return r == 0;
		}

		[DllImport("phone.dll", CharSet = CharSet.Unicode)]
		private static extern int PhoneAddSpeedDial(int dwFlags, ref int piKey, string pszDisplayName, string pszTelNumber);

		/// <summary>
		/// Adds the phone number to the speed dial keys.
		/// </summary>
		/// <param name="entry">The speed dial key index from the interval (2,99).</param>
		/// <param name="name">The name of the speed dial key.</param>
		/// <param name="number">The phone number.</param>
		/// <returns>True if phone number was succesfully added to the speed dial keys.</returns>
		/// <exception cref="ArgumentOutOfRangeException">The entry index is outside the interval (2,99).</exception>
		/// <remarks>In device emulator, this function is not implemented correctly and the operating system may crash if an emulator is not focused.
		/// Make sure that emulator has focus or use the function only on physical devices.
		/// </remarks>
		public static bool AddSpedDial(int entry, string name, string number)
		{
			// Accepted keys run from 2 to 99 inclusive. For example, 1 and 100 are rejected before
			// any native call.
			if (entry < 2 || entry > 99)
				throw new ArgumentOutOfRangeException("entry", "entry index must be a number from the interval (2,99).");

			int i;
			try
			{
				//the operating system may crash if PhoneAddSpeedDial function fails
				i = PhoneAddSpeedDial(0, ref entry, name, number);
			}
			catch
			{
				i = -1;
			}
			// Any non-negative native result counts as success here, unlike MakeCall, which needs
			// exactly 0.
			return i >= 0;
		}

		/// <summary>
		/// Gets the International Mobile Equipment Identity number for the phone.
		/// </summary>
		/// <value>The device IMEI.</value>
		public static string IMEI
		{
			get { return PhoneInfo.IMEI; }
		}

		/// <summary>
		/// Gets the International Mobile Subscriber Identity number for the phone.
		/// </summary>
		/// <value>The device IMSI.</value>
		public static string IMSI
		{
			get { return PhoneInfo.IMSI; }
		}

		/// <summary>
		/// Gets the phone manufacturer name.
		/// </summary>
		public static string Manufacturer
		{
			get { return PhoneInfo.Manufacturer; }
		}
		/// <summary>
		/// Gets the phone model name
		/// </summary>
		public static string Model
		{
			get { return PhoneInfo.Model; }
		}

		/// <summary>
		/// Gets the device software revision.
		/// </summary>
		public static string Revision
		{
			get { return PhoneInfo.Revision; }
		}

		/// <summary>
		/// Gets the subscriber phone number from the SIM card.
		/// </summary>
		public static string PhoneNumber
		{
			get { return PhoneInfo.PhoneNumber; }
		}

		/// <summary>
		/// Gets the subscriber country.
		/// </summary>
		/// <returns>
		/// The text form of the subscriber's Mobile Country Code.
		/// </returns>
		public static string SubscriberCountry
		{
			// Returns the enum's text form, not the numeric country code.
			get { return PhoneInfo.MCC.ToString(); }
		}

		/// <summary>
		/// Gets the Mobile Country Code.
		/// </summary>
		public static MCC MCC
		{
			get { return PhoneInfo.MCC; }
		}

		#region Status
		public static PhoneStatus Status
		{
			get
			{
				// Returns 0 when the value is missing, so every flag reads as clear and
				// DeviceState reports NotPresent.
				return (PhoneStatus)Registry.GetValue(PhoneRegKeyPath, PhoneStatusRegValue, 0);
			}
		}

		/// <summary>
		/// Notifies about a change in phone status.
		/// </summary>
		/// <example>
		/// <code>
		/// <![CDATA[
		/// Phone ph = new Phone();
		/// ph.StatusChanged += new PhoneStatusChangedEventHandler(ph_StatusChanged);
		/// 
		/// static private void ph_StatusChanged(object sender, ChangedValEventArgs<PhoneStatus> ea)
		/// {
		///     //if (ea.Val & PhoneStatus.RadioHardwareInitialized) != 0)
		///     //   ...
		/// }
		/// ]]>
		/// </code>
		/// </example>
		public event PhoneStatusChangedEventHandler StatusChanged
		{
			add
			{
				// The event path always uses the full mask, so it can only share a watcher with
				// registrations made with AllValuesMask.
				RegisterStatusChange(value, PhoneStatus.AllValuesMask, PhoneStatus.AllValuesMask);
			}
			remove
			{
				UnregisterStatusChange(value);
			}
		}

		/// <summary>
		/// There is one watcher per instance, shared by all status handlers; it is created by the
		/// first registration and disposed when the last handler is removed.
		/// </summary>
		private RegistryState _StatusState = null;
		private PhoneStatusChangedEventHandler _StatusStateHandler;

		/// <summary>
		/// Register the phone status change.
		/// </summary>
		/// <param name="handler">The handler.</param>
		/// <param name="mask">The phone status mask to determine what change is being evaluated.</param>
		public void RegisterStatusChange(PhoneStatusChangedEventHandler handler, PhoneStatus mask)
		{
			RegisterStatusChange(handler, mask, PhoneStatus.AllValuesMask);
		}
		/// <summary>
		/// Register the phone status change.
		/// </summary>
		/// <param name="handler">The handler.</param>
		/// <param name="mask">The phone status mask to determine what change is being evaluated.</param>
		/// <param name="comparisonValue">The comparison value.</param>
		public void RegisterStatusChange(PhoneStatusChangedEventHandler handler, PhoneStatus mask, PhoneStatus comparisonValue)
		{
			// The mask and comparison value are fixed by the first registration. Later
			// registrations must use the same values or a NotSupportedException is thrown.
			if (_StatusState == null)
			{
				_StatusState = new RegistryState(PhoneRegKeyPath, PhoneStatusRegValue);
				_StatusState.BitMask = (int)mask;
				_StatusState.ComparisonValue = comparisonValue;
				_StatusState.Changed += new ChangeEventHandler(OnStatusChanged);
			}
			else
			{
				// Both the mask and the comparison value are compared as ints, because the stored
				// comparison value is held as an object.
				if (_StatusState.BitMask != (int)mask || (int)_StatusState.ComparisonValue != (int)comparisonValue)
					throw new NotSupportedException("Another status changed handler with different mask or value was already defined.");
			}

			_StatusStateHandler += handler;
		}

		/// <summary>
		/// Unregister the phone status change.
		/// </summary>
		/// <param name="handler">The handler.</param>
		public void UnregisterStatusChange(PhoneStatusChangedEventHandler handler)
		{
			// A null handler clears every status handler at once; Dispose relies on this.
			if (handler == null)
			{
				_StatusStateHandler = null;
			}
			else
			{
				_StatusStateHandler -= handler;
			}

			// The watcher is disposed only after the handler list is empty, so it never fires with
			// no one to notify.
			if (_StatusStateHandler == null && _StatusState != null)
			{
				// A new delegate over the same method and target compares equal, so this removes
				// the handler attached at registration.
				_StatusState.Changed -= new ChangeEventHandler(OnStatusChanged);
				_StatusState.Dispose();
				_StatusState = null;
			}
		}

		private void OnStatusChanged(object sender, ChangeEventArgs e)
		{
			// The list is checked because a notification may arrive after the last handler was
			// removed.
			if (_StatusStateHandler != null)
				_StatusStateHandler(this, new ChangedValEventArgs<PhoneStatus>((PhoneStatus)e.NewValue));
		}
		#endregion

		#region SignalStrength

		public static int SignalStrength
		{
			get { return SystemState.PhoneSignalStrength; }
		}

		/// <summary>
		/// Notifies about a change in phone signal strength.
		/// </summary>
		public event PhoneSignalStrengthChangedEventHandler SignalStrengthChanged
		{
			add
			{
				// AnyChange with 0 means every change is reported; explicit registrations must
				// match these values to share the watcher.
				RegisterSignalStrengthChange(value, StatusComparisonType.AnyChange, 0);
			}
			remove
			{
				UnregisterSignalStrengthChange(value);
			}
		}

		private SystemState _SignalStrength;
		private PhoneSignalStrengthChangedEventHandler _SignalStrengthHandler;

		/// <summary>
		/// Register the phone signal strength change.
		/// </summary>
		/// <param name="handler">The handler.</param>
		/// <param name="comparisonType">Type of the comparison.</param>
		/// <param name="comparisonValue">The comparison value. Must be an integer from the interval 0-100.</param>
		public void RegisterSignalStrengthChange(PhoneSignalStrengthChangedEventHandler handler, StatusComparisonType comparisonType, int comparisonValue)
		{
			// The comparison type and value are fixed by the first registration, as with status
			// changes.
			if (_SignalStrength == null)
			{
				_SignalStrength = new SystemState(SystemProperty.PhoneSignalStrength);
				_SignalStrength.ComparisonType = comparisonType;
				_SignalStrength.ComparisonValue = comparisonValue;
				_SignalStrength.Changed += new ChangeEventHandler(OnSignalStrengthChanged);
			}
			else
			{
				// ComparisonValue is stored as an object, so it is cast back to int to compare by
				// value rather than by reference.
				if (_SignalStrength.ComparisonType != comparisonType || (int)_SignalStrength.ComparisonValue != comparisonValue)
					throw new NotSupportedException("Another signal strength changed handler with different comparison type or value was already defined.");
			}

			_SignalStrengthHandler += handler;
		}

		/// <summary>
		/// Unregister the phone signal strength change.
		/// </summary>
		/// <param name="handler">The handler.</param>
		public void UnregisterSignalStrengthChange(PhoneSignalStrengthChangedEventHandler handler)
		{
			if (handler == null)
			{
				_SignalStrengthHandler = null;
			}
			else
			{
				_SignalStrengthHandler -= handler;
			}

			if (_SignalStrengthHandler == null && _SignalStrength != null)
			{
				_SignalStrength.Changed -= new ChangeEventHandler(OnSignalStrengthChanged);
				_SignalStrength.Dispose();
				_SignalStrength = null;
			}
		}

		private void OnSignalStrengthChanged(object sender, ChangeEventArgs e)
		{
			if (_SignalStrengthHandler != null)
				_SignalStrengthHandler(this, new ChangedValEventArgs<int>((int)e.NewValue));
		}
		#endregion

		#region OperatorName
		public static string OperatorName
		{
			// An empty string is returned when the operator name value is missing.
			get { return (string)Registry.GetValue(PhoneRegKeyPath, PhoneOperatorNameRegValue, string.Empty); }
		}

		/// <summary>
		/// Notifies about a change in phone operator name.
		/// </summary>
		public event PhoneOperatorNameChangedEventHandler OperatorNameChanged
		{
			add
			{
				// The event path registers AnyChange with an empty comparison string; explicit
				// registrations must match these values to share the watcher.
				RegisterOperatorNameChange(value, StatusComparisonType.AnyChange, string.Empty);
			}
			remove
			{
				UnregisterOperatorNameChange(value);
			}
		}

		private RegistryState _OperatorName = null;
		private PhoneOperatorNameChangedEventHandler _OperatorNameHandler;

		/// <summary>
		/// Register the phone operator name change.
		/// </summary>
		/// <param name="handler">The handler.</param>
		/// <param name="comparisonType">Type of the comparison.</param>
		/// <param name="comparisonValue">The comparison value.</param>
		public void RegisterOperatorNameChange(PhoneOperatorNameChangedEventHandler handler, StatusComparisonType comparisonType, string comparisonValue)
		{
			if (_OperatorName == null)
			{
				_OperatorName = new RegistryState(PhoneRegKeyPath, PhoneOperatorNameRegValue);
				_OperatorName.ComparisonType = comparisonType;
				_OperatorName.ComparisonValue = comparisonValue;
				_OperatorName.Changed += new ChangeEventHandler(OnOperatorNameChanged);
			}
			else
			{
				// Casting the stored value to string makes this a string value comparison, not an
				// object reference comparison.
				if (_OperatorName.ComparisonType != comparisonType || (string)_OperatorName.ComparisonValue != comparisonValue)
					throw new NotSupportedException("Another operator name changed handler with different comparison type or value was already defined.");
			}

			_OperatorNameHandler += handler;
		}

		/// <summary>
		/// Unregister the phone operator name change.
		/// </summary>
		/// <param name="handler">The handler.</param>
		public void UnregisterOperatorNameChange(PhoneOperatorNameChangedEventHandler handler)
		{
			if (handler == null)
			{
				_OperatorNameHandler = null;
			}
			else
			{
				_OperatorNameHandler -= handler;
			}

			if (_OperatorNameHandler == null && _OperatorName != null)
			{
				_OperatorName.Changed -= new ChangeEventHandler(OnOperatorNameChanged);
				_OperatorName.Dispose();
				_OperatorName = null;
			}
		}

		private void OnOperatorNameChanged(object sender, ChangeEventArgs e)
		{
			if (_OperatorNameHandler != null)
				_OperatorNameHandler(this, new ChangedValEventArgs<string>((string)e.NewValue));
		}
		#endregion

		#region ActiveCallCount
		public static int ActiveCallCount
		{
			get
			{
				return SystemState.PhoneActiveCallCount;
			}
		}

		/// <summary>
		/// Notifies about a change in number of active phone calls.
		/// </summary>
		public event PhoneActiveCallCountChangedEventHandler ActiveCallCountChanged
		{
			add
			{
				// The event path registers AnyChange with 0, so explicit registrations must use
				// the same values to share the watcher.
				RegisterActiveCallCountChange(value, StatusComparisonType.AnyChange, 0);
			}
			remove
			{
				UnregisterActiveCallCountChange(value);
			}
		}

		private SystemState _ActiveCallCount;
		private PhoneActiveCallCountChangedEventHandler _ActiveCallCountHandler;

		/// <summary>
		/// Register the active call count change.
		/// </summary>
		/// <param name="handler">The handler.</param>
		/// <param name="comparisonType">Type of the comparison.</param>
		/// <param name="comparisonValue">The comparison value.</param>
		public void RegisterActiveCallCountChange(PhoneActiveCallCountChangedEventHandler handler, StatusComparisonType comparisonType, int comparisonValue)
		{
			// The comparison type and value are fixed by the first registration; a different pair
			// is rejected.
			if (_ActiveCallCount == null)
			{
				_ActiveCallCount = new SystemState(SystemProperty.PhoneActiveCallCount);
				_ActiveCallCount.ComparisonType = comparisonType;
				_ActiveCallCount.ComparisonValue = comparisonValue;
				_ActiveCallCount.Changed += new ChangeEventHandler(OnActiveCallCountChanged);
			}
			else
			{
				if (_ActiveCallCount.ComparisonType != comparisonType || (int)_ActiveCallCount.ComparisonValue != comparisonValue)
					throw new NotSupportedException("Another ActiveCallCount changed handler with different comparison type or value was already defined.");
			}

			_ActiveCallCountHandler += handler;
		}

		/// <summary>
		/// Unregister the active call count change.
		/// </summary>
		/// <param name="handler">The handler.</param>
		public void UnregisterActiveCallCountChange(PhoneActiveCallCountChangedEventHandler handler)
		{
			if (handler == null)
			{
				_ActiveCallCountHandler = null;
			}
			else
			{
				_ActiveCallCountHandler -= handler;
			}

			if (_ActiveCallCountHandler == null && _ActiveCallCount != null)
			{
				_ActiveCallCount.Changed -= new ChangeEventHandler(OnActiveCallCountChanged);
				_ActiveCallCount.Dispose();
				_ActiveCallCount = null;
			}
		}

		private void OnActiveCallCountChanged(object sender, ChangeEventArgs e)
		{
			if (_ActiveCallCountHandler != null)
				_ActiveCallCountHandler(this, new ChangedValEventArgs<int>((int)e.NewValue));
		}
		#endregion

		#region MissedCallCount
		public static int MissedCallCount
		{
			get
			{
				return SystemState.PhoneMissedCalls;
			}
		}

		/// <summary>
		/// Notifies about a change in number of missed phone calls.
		/// </summary>
		public event PhoneMissedCallCountChangedEventHandler MissedCallCountChanged
		{
			add
			{
				// The event path registers AnyChange with 0, so explicit registrations must use
				// the same values to share the watcher.
				RegisterMissedCallCountChange(value, StatusComparisonType.AnyChange, 0);
			}
			remove
			{
				UnregisterMissedCallCountChange(value);
			}
		}

		private SystemState _MissedCallCount;
		private PhoneMissedCallCountChangedEventHandler _MissedCallCountHandler;

		/// <summary>
		/// Register the missed call count change.
		/// </summary>
		/// <param name="handler">The handler.</param>
		/// <param name="comparisonType">Type of the comparison.</param>
		/// <param name="comparisonValue">The comparison value.</param>
		public void RegisterMissedCallCountChange(PhoneMissedCallCountChangedEventHandler handler, StatusComparisonType comparisonType, int comparisonValue)
		{
			// The comparison type and value are fixed by the first registration; a different pair
			// is rejected.
			if (_MissedCallCount == null)
			{
				_MissedCallCount = new SystemState(SystemProperty.PhoneMissedCalls);
				_MissedCallCount.ComparisonType = comparisonType;
				_MissedCallCount.ComparisonValue = comparisonValue;
				_MissedCallCount.Changed += new ChangeEventHandler(OnMissedCallCountChanged);
			}
			else
			{
				if (_MissedCallCount.ComparisonType != comparisonType || (int)_MissedCallCount.ComparisonValue != comparisonValue)
					throw new NotSupportedException("Another signal strength changed handler with different comparison type or value was already defined.");
			}

			_MissedCallCountHandler += handler;
		}

		/// <summary>
		/// Unregister the missed call count change.
		/// </summary>
		/// <param name="handler">The handler.</param>
		public void UnregisterMissedCallCountChange(PhoneMissedCallCountChangedEventHandler handler)
		{
			if (handler == null)
			{
				_MissedCallCountHandler = null;
			}
			else
			{
				_MissedCallCountHandler -= handler;
			}

			if (_MissedCallCountHandler == null && _MissedCallCount != null)
			{
				_MissedCallCount.Changed -= new ChangeEventHandler(OnMissedCallCountChanged);
				_MissedCallCount.Dispose();
				_MissedCallCount = null;
			}
		}

		private void OnMissedCallCountChanged(object sender, ChangeEventArgs e)
		{
			if (_MissedCallCountHandler != null)
				_MissedCallCountHandler(this, new ChangedValEventArgs<int>((int)e.NewValue));
		}
		#endregion

		#region CellBroadcastMessage
		public static Caller TalkingCaller
		{
			get
			{
				// Null is returned when no number is reported; otherwise a Caller is built from
				// the "Caller" key name.
				if (string.IsNullOrEmpty(SystemState.PhoneTalkingCallerNumber))
					return null;

				return new Caller("Caller");
			}
		}

		public static Caller IncomingCaller
		{
			get
			{
				// Null is returned when no incoming number is reported; otherwise a Caller is
				// built from the "Incoming Caller" key name.
				if (string.IsNullOrEmpty(SystemState.PhoneIncomingCallerNumber))
					return null;

				return new Caller("Incoming Caller");
			}
		}

		public static Caller LastIncomingCaller
		{
			get
			{
				// Null is returned when no last incoming number is reported; otherwise a Caller is
				// built from the "Last Incoming Caller" key name.
				if (string.IsNullOrEmpty(SystemState.PhoneLastIncomingCallerNumber))
					return null;

				return new Caller("Last Incoming Caller");
			}
		}

		public static string CellBroadcastMessage
		{
			get { return SystemState.PhoneCellBroadcast; }
		}
		#endregion
		public static bool MultiLineCapabilities
		{
			get { return SystemState.PhoneMultiLine; }
		}
	}
	#endregion
}

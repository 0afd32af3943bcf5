/*
 * Exercises the phone library from the command line. It first applies any radio states given as
 * arguments. It then prints the radios, the phone's status, its callers and its identity. Last, it
 * walks the call log and looks up a contact for each entry.
 */
using System;
using Renvaren.Phone;
using Renvaren.Phone.CallHistory;
using PhoneDevice = Renvaren.Phone.Phone;

// Prints the radios, the phone's state, its identity and its call history. An argument such as
// "Bluetooth=On" sets that radio's state first (Phone, WiFi or Bluetooth).
static class Program
{
	static void Main(string[] args)
	{
		foreach (string arg in args)
		{
			// Each argument is split at '='. An unknown name before it is ignored. A known name
			// needs a value after it that Enum.Parse can match to a member name; otherwise an
			// exception is thrown.
			string[] set = arg.Split('=');
			if (set[0] == "Phone")
				PhoneDevice.DeviceState = (PhoneDeviceState)Enum.Parse(typeof(PhoneDeviceState), set[1]);
			else if (set[0] == "WiFi")
				WiFi.DeviceState = (WiFiState)Enum.Parse(typeof(WiFiState), set[1]);
			else if (set[0] == "Bluetooth")
				Bluetooth.DeviceState = (BluetoothState)Enum.Parse(typeof(BluetoothState), set[1]);
		}

		Console.WriteLine("Phone:     present {0}, state {1}", PhoneDevice.DevicePresent, PhoneDevice.DeviceState);
		Console.WriteLine("WiFi:      present {0}, state {1}, device {2}, name {3}, network {4}",
			WiFi.DevicePresent, WiFi.DeviceState, WiFi.DeviceName, WiFi.DisplayName, WiFi.ConnectedNetwork);
		Console.WriteLine("Bluetooth: present {0}, state {1}", Bluetooth.DevicePresent, Bluetooth.DeviceState);

		Console.WriteLine("Status {0}, signal {1}, operator {2}, active calls {3}, missed calls {4}, data call {5}",
			PhoneDevice.Status, PhoneDevice.SignalStrength, PhoneDevice.OperatorName,
			PhoneDevice.ActiveCallCount, PhoneDevice.MissedCallCount, PhoneDevice.CellularConnection);
		PrintCaller("Talking", PhoneDevice.TalkingCaller);
		PrintCaller("Incoming", PhoneDevice.IncomingCaller);
		PrintCaller("Last incoming", PhoneDevice.LastIncomingCaller);
		Console.WriteLine("Cell broadcast: {0}; multiline: {1}", PhoneDevice.CellBroadcastMessage, PhoneDevice.MultiLineCapabilities);

		Console.WriteLine("{0} {1} rev {2}, IMEI {3}, IMSI {4}, number {5}, MCC {6} ({7})",
			PhoneDevice.Manufacturer, PhoneDevice.Model, PhoneDevice.Revision, PhoneDevice.IMEI, PhoneDevice.IMSI,
			PhoneDevice.PhoneNumber, (int)PhoneDevice.MCC, PhoneDevice.SubscriberCountry);

		// The using block disposes the log on every path, including the early return when Open
		// fails.
		using (Wrapper log = new Wrapper())
		{
			if (!log.Open())
			{
				Console.WriteLine("The call log can't be opened.");
				return;
			}
			Console.WriteLine("Call log: {0} entries", log.Count);
			foreach (Entry e in log.Entries)
			{
				// A null contact prints as "none".
				var contact = e.FindOutlookContact();
				Console.WriteLine("  {0:g} - {1:t} ({2}) {3} {4}{5}{6}{7} {8} {9} [{10}] contact: {11}",
					e.StartTime, e.EndTime, e.Duration, e.Type, e.CallDirection,
					e.Connected ? " connected" : "", e.Ended ? " ended" : "", e.Roaming ? " roaming" : "",
					e.Name, e.Number, e.Note, contact != null ? contact.FileAs : "none");
			}
			log.Close();
		}
	}

	static void PrintCaller(string what, Caller caller)
	{
		// A null caller prints "none"; otherwise the name and number are joined by a space.
		Console.WriteLine("{0} caller: {1}", what, caller == null ? "none" : caller.Name + " " + caller.Number);
	}
}

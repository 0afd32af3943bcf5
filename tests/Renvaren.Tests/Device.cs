using System;
using System.IO;
using System.Threading;
using Microsoft.Win32;
using PhoneDevice = Renvaren.Phone.Phone;

namespace Renvaren.Tests
{
	// The device stand-in's file, its request log and a registry of the tests' own. RadioDevice
	// enumerates the radios once a process, so all is in place before the library's first use.
	internal static class Device
	{
		public const string PhoneKey = @"HKEY_LOCAL_MACHINE\System\State\Phone";
		public const string HardwareKey = @"HKEY_LOCAL_MACHINE\System\State\Hardware";

		public static readonly string Folder = Path.Combine(Path.GetTempPath(), "renvaren-tests-" + Guid.NewGuid().ToString("N"));
		public static readonly string Log = Path.Combine(Folder, "requests.log");
		// What the library wrote on standard error at its first use.
		public static readonly string FirstUseNotice;

		static Device()
		{
			Directory.CreateDirectory(Folder);
			string file = Path.Combine(Folder, "device.txt");
			File.WriteAllLines(file, new[]
			{
				"radio=phone|1|Cellular Line|Phone",
				"radio=wifi|0|TIACXWLN1|WLAN",
				"radio=bluetooth|1|BTHUART|Bluetooth",
				"manufacturer=Acme", "model=Rover 9", "revision=1.2.3",
				"imei=356938035643809", "imsi=262011234567890", "number=+4930123456",
				"call=2026-12-01 09:00:00|2026-12-01 09:00:00|missed|8|0|+4930111|||",
				"call=2026-12-01 10:00:00|2026-12-01 10:05:30|incoming|2|2|+4930222|Bob Jones|w|about the offer",
				"call=2026-12-02 18:30:00|2026-12-02 18:31:00|outgoing|15|2|+4930333|Carl|h|abroad",
				"contact=Anna Smith",
				"contact=Bob Jones",
			});
			Environment.SetEnvironmentVariable("RENVAREN_DEVICE", file);
			Environment.SetEnvironmentVariable("RENVAREN_DEVICE_LOG", Log);
			Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Folder, "registry"));

			TextWriter error = Console.Error;
			StringWriter captured = new StringWriter();
			Console.SetError(captured);
			try
			{
				bool present = PhoneDevice.DevicePresent;
			}
			finally
			{
				Console.SetError(error);
			}
			FirstUseNotice = captured.ToString();
		}

		// Empties the request log and returns its lines after the action.
		public static string[] Requests(Action action)
		{
			File.WriteAllText(Log, string.Empty);
			action();
			return File.ReadAllLines(Log);
		}

		public static void Set(string key, string name, object value)
		{
			Registry.SetValue(key, name, value);
		}

		public static void Clear(string key, string name)
		{
			using (RegistryKey k = Registry.LocalMachine.CreateSubKey(key.Substring(@"HKEY_LOCAL_MACHINE\".Length)))
				k.DeleteValue(name, false);
		}

		// Waits for the registry watchers (they read the registry every 100 ms) to signal.
		public static bool Wait(WaitHandle signal)
		{
			return signal.WaitOne(3000);
		}
	}
}

/*
 * Tests radio presence and state, phone status watching, signal, operator, call counts and caller
 * details. Values are written with Device.Set under the phone and hardware state keys and read
 * back through the library's static properties; state setters are checked through the lines they
 * write to the request log. Change events come from watchers that read the registry on a timer, so
 * each test sets a wait handle in its handler and waits for it with a time limit. The tests share
 * one registry, so each first sets every value it reads.
 */
using System;
using System.Threading;
using Renvaren.Phone;
using Xunit;
using PhoneDevice = Renvaren.Phone.Phone;

namespace Renvaren.Tests
{
	public class PhoneTests
	{
		[Fact]
		public void FirstUseShowsTheEvaluationNotice()
		{
			// Device's static constructor caught standard error during the library's first use;
			// reading FirstUseNotice runs it if it has not run yet.
			Assert.Contains("evaluation version", Device.FirstUseNotice);
		}

		[Fact]
		public void RadiosReadTheirStateAndSetItOnTheDevice()
		{
			// RadioPresent with RadioOff reads as Off; the Wifi value 2|8 reads as Connecting and
			// Bluetooth 3 as Visible.
			Device.Set(Device.PhoneKey, "Status", (int)(PhoneStatus.RadioPresent | PhoneStatus.RadioOff));
			Device.Set(Device.HardwareKey, "Wifi", 2 | 8);
			Device.Set(Device.HardwareKey, "Bluetooth", 3);

			Assert.True(PhoneDevice.DevicePresent && WiFi.DevicePresent && Bluetooth.DevicePresent);
			Assert.Equal(PhoneDeviceState.Off, PhoneDevice.DeviceState);
			Assert.Equal(WiFiState.Connecting, WiFi.DeviceState);
			Assert.Equal(BluetoothState.Visible, Bluetooth.DeviceState);
			// Both names come from the wifi radio line of the device file.
			Assert.Equal("TIACXWLN1", WiFi.DeviceName);
			Assert.Equal("WLAN", WiFi.DisplayName);

			Device.Set(Device.PhoneKey, "Status", 0);
			// Without the RadioPresent bit the state is NotPresent, whatever the other bits.
			Assert.Equal(PhoneDeviceState.NotPresent, PhoneDevice.DeviceState);

			string[] requests = Device.Requests(() =>
			{
				PhoneDevice.DeviceState = PhoneDeviceState.On;
				WiFi.DeviceState = WiFiState.Off;
				Bluetooth.DeviceState = BluetoothState.Visible;
			});
			// Each setter logs the radio's device name from the device file: On as 1, Off as 0,
			// Visible as 2, always with save=1.
			Assert.Equal(new[]
			{
				"ChangeRadioState device=Cellular Line state=1 save=1",
				"ChangeRadioState device=TIACXWLN1 state=0 save=1",
				"ChangeRadioState device=BTHUART state=2 save=1",
			}, requests);

			// States that only report on the radio, such as NotPresent, Connecting or Connected,
			// cannot be set.
			Assert.Throws<ArgumentException>(() => PhoneDevice.DeviceState = PhoneDeviceState.NotPresent);
			Assert.Throws<ArgumentException>(() => WiFi.DeviceState = WiFiState.Connecting);
			Assert.Throws<ArgumentException>(() => WiFi.DeviceState = WiFiState.Connected);
			Assert.Throws<ArgumentException>(() => Bluetooth.DeviceState = BluetoothState.NotPresent);
		}

		[Fact]
		public void ConnectedNetworkNeedsTheConnectedAdapter()
		{
			const string networkKey = @"HKEY_LOCAL_MACHINE\System\State\Connections\Network";
			// With this adapter and the Wifi value 2|8|16 the network description is returned; a
			// different adapter gives an empty string, not null.
			Device.Set(networkKey, "Adapters", "WLN1");
			Device.Set(networkKey, "Descriptions", "HomeNet");
			Device.Set(Device.HardwareKey, "Wifi", 2 | 8 | 16);
			Assert.Equal("HomeNet", WiFi.ConnectedNetwork);

			Device.Set(networkKey, "Adapters", "USB1");
			Assert.Equal(string.Empty, WiFi.ConnectedNetwork);
		}

		[Fact]
		public void DeviceStateChangedFiresWhenTheRadioValueChanges()
		{
			// Starting from 0 makes the later 1 differ from the watcher's first read.
			Device.Set(Device.HardwareKey, "Bluetooth", 0);
			using (Bluetooth bluetooth = new Bluetooth())
			using (ManualResetEvent changed = new ManualResetEvent(false))
			{
				bluetooth.DeviceStateChanged += (s, e) => changed.Set();
				Device.Set(Device.HardwareKey, "Bluetooth", 1);
				// Device.Wait gives up after three seconds and returns false.
				Assert.True(Device.Wait(changed));
			}
		}

		[Fact]
		public void StatusChangesAreReportedUntilUnregistered()
		{
			Device.Set(Device.PhoneKey, "Status", (int)PhoneStatus.RadioPresent);
			Assert.Equal(PhoneStatus.RadioPresent, PhoneDevice.Status);

			using (PhoneDevice phone = new PhoneDevice())
			using (AutoResetEvent changed = new AutoResetEvent(false))
			{
				// Written by the handler on the timer thread and read only after the wait returns.
				PhoneStatus reported = 0;
				phone.StatusChanged += (s, e) => { reported = e.NewValue; changed.Set(); };
				Device.Set(Device.PhoneKey, "Status", (int)(PhoneStatus.RadioPresent | PhoneStatus.ActiveDataCall));
				Assert.True(Device.Wait(changed));
				Assert.Equal(PhoneStatus.RadioPresent | PhoneStatus.ActiveDataCall, reported);

				// Registering for one specific status value is not supported.
				Assert.Throws<NotSupportedException>(() => phone.RegisterStatusChange((s, e) => { }, PhoneStatus.RadioOff));

				phone.UnregisterStatusChange(null);
				Device.Set(Device.PhoneKey, "Status", (int)PhoneStatus.RadioPresent);
				// 500 ms spans several polls, so no signal means no event after unregistering.
				Assert.False(changed.WaitOne(500));
			}
		}

		[Fact]
		public void RadioWatcherSeesOnlyTheRadioOffBit()
		{
			Device.Set(Device.PhoneKey, "Status", (int)PhoneStatus.RadioPresent);
			using (PhoneDevice phone = new PhoneDevice())
			using (AutoResetEvent changed = new AutoResetEvent(false))
			{
				phone.DeviceStateChanged += (s, e) => changed.Set();
				// Only ActiveDataCall changes here, so the masked value the radio watcher compares
				// stays the same and no event fires; the next change sets RadioOff.
				Device.Set(Device.PhoneKey, "Status", (int)(PhoneStatus.RadioPresent | PhoneStatus.ActiveDataCall));
				Assert.False(changed.WaitOne(500));
				Device.Set(Device.PhoneKey, "Status", (int)(PhoneStatus.RadioPresent | PhoneStatus.RadioOff));
				Assert.True(Device.Wait(changed));
			}
		}

		[Fact]
		public void SignalOperatorAndCallCountsAreRead()
		{
			Device.Set(Device.PhoneKey, "Signal Strength", 73);
			Device.Set(Device.PhoneKey, "Current Operator Name", "Telco");
			Device.Set(Device.PhoneKey, "Active Call Count", 1);
			Device.Set(Device.PhoneKey, "Missed Call Count", 2);
			Assert.Equal(73, PhoneDevice.SignalStrength);
			Assert.Equal("Telco", PhoneDevice.OperatorName);
			Assert.Equal(1, PhoneDevice.ActiveCallCount);
			Assert.Equal(2, PhoneDevice.MissedCallCount);

			using (PhoneDevice phone = new PhoneDevice())
			using (AutoResetEvent changed = new AutoResetEvent(false))
			{
				int missed = 0;
				string name = null;
				// Both handlers share one AutoResetEvent, so the two registry changes are made and
				// awaited one at a time.
				phone.MissedCallCountChanged += (s, e) => { missed = e.NewValue; changed.Set(); };
				phone.OperatorNameChanged += (s, e) => { name = e.NewValue; changed.Set(); };
				Device.Set(Device.PhoneKey, "Missed Call Count", 3);
				Assert.True(Device.Wait(changed));
				Assert.Equal(3, missed);
				Device.Set(Device.PhoneKey, "Current Operator Name", "Roamer");
				Assert.True(Device.Wait(changed));
				Assert.Equal("Roamer", name);
				Assert.Throws<NotSupportedException>(() => phone.RegisterMissedCallCountChange((s, e) => { }, Microsoft.WindowsMobile.Status.StatusComparisonType.AnyChange, 5));
			}
		}

		[Fact]
		public void CallersAreReadByTheirKeyName()
		{
			Device.Set(Device.PhoneKey, "Caller Number", "+4930999");
			Device.Set(Device.PhoneKey, "Caller Name", "Dora");
			Device.Set(Device.PhoneKey, "Incoming Caller Number", "+4930888");
			Device.Set(Device.PhoneKey, "Incoming Caller Name", "Emil");
			// Deleting the value makes LastIncomingCaller null rather than a caller with empty
			// fields; the deletion also passes when the value is already missing.
			Device.Clear(Device.PhoneKey, "Last Incoming Caller Number");
			Device.Set(Device.PhoneKey, "Cell Broadcast", "Area 51");
			// Any nonzero Multiline value reads as true.
			Device.Set(Device.PhoneKey, "Multiline", 1);

			Assert.Equal("Dora", PhoneDevice.TalkingCaller.Name);
			Assert.Equal("+4930999", PhoneDevice.TalkingCaller.Number);
			Assert.Equal("Emil", PhoneDevice.IncomingCaller.Name);
			Assert.Equal("+4930888", PhoneDevice.IncomingCaller.Number);
			Assert.Null(PhoneDevice.LastIncomingCaller);
			Assert.Equal("Area 51", PhoneDevice.CellBroadcastMessage);
			Assert.True(PhoneDevice.MultiLineCapabilities);
		}
	}
}

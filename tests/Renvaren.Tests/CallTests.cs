/*
 * Tests the phone library's calling, speed dial, cellular data connection, line identity and call
 * history against the device file and request log that Device sets up. Each action runs inside
 * Device.Requests, which empties the log first, so a test compares exactly the lines its own calls
 * wrote, in call order. Some tests also write registry values with Device.Set and read them back
 * through Phone properties. The constructor makes sure the environment Device sets is in place
 * before the library is first used.
 */
using System;
using Renvaren.Phone;
using Renvaren.Phone.CallHistory;
using Xunit;
using PhoneDevice = Renvaren.Phone.Phone;

namespace Renvaren.Tests
{
	public class CallTests
	{
		// Every test here reads the device file, so Device sets it up first, whatever runs alone.
		public CallTests()
		{
			// A test that uses only PhoneDevice, such as IdentityComesFromTheCellularLine, touches
			// no Device member, so this call is what runs Device's static constructor in that
			// case; the runtime runs it at most once per process.
			System.Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(typeof(Device).TypeHandle);
		}

		[Fact]
		public void MakeCallReachesTheDevice()
		{
			bool prompted = false, direct = false;
			string[] requests = Device.Requests(() =>
			{
				prompted = PhoneDevice.MakeCall("+4930123", "Anna Smith", true);
				direct = PhoneDevice.MakeCall("+4930456", "Bob", false);
			});
			Assert.True(prompted && direct);
			// The prompt flag is logged as 1 for true and 0 for false, one line per call.
			Assert.Equal(new[]
			{
				"PhoneMakeCall number=+4930123 party=Anna Smith prompt=1",
				"PhoneMakeCall number=+4930456 party=Bob prompt=0",
			}, requests);
		}

		[Fact]
		public void SpeedDialTakesKeysFrom2To99()
		{
			bool added = false;
			string[] requests = Device.Requests(() => added = PhoneDevice.AddSpedDial(2, "Anna Smith", "+4930123"));
			Assert.True(added);
			Assert.Equal(new[] { "PhoneAddSpeedDial key=2 name=Anna Smith number=+4930123" }, requests);

			// Keys 1 and 100 lie just outside the accepted range of 2 to 99.
			Assert.Throws<ArgumentOutOfRangeException>(() => PhoneDevice.AddSpedDial(1, "A", "1"));
			Assert.Throws<ArgumentOutOfRangeException>(() => PhoneDevice.AddSpedDial(100, "A", "1"));
		}

		[Fact]
		public void CellularConnectionConnectsAndHangsUp()
		{
			// Setting true logs one connect request; setting false logs a key press and release of
			// the same key, then the release request, in that order.
			Assert.Equal(new[] { "ConnMgrEstablishConnection guid={436EF144-B4FB-4863-A041-8F905A62C572} flags=1" },
				Device.Requests(() => PhoneDevice.CellularConnection = true));
			Assert.Equal(new[] { "keybd_event vk=126 down", "keybd_event vk=126 up", "ConnMgrReleaseConnection cache=0" },
				Device.Requests(() => PhoneDevice.CellularConnection = false));

			// The getter reads the Status bits from the registry rather than remembering the last
			// value set: it is true only while ActiveDataCall is among them.
			Device.Set(Device.PhoneKey, "Status", (int)(PhoneStatus.RadioPresent | PhoneStatus.ActiveDataCall));
			Assert.True(PhoneDevice.CellularConnection);
			Device.Set(Device.PhoneKey, "Status", (int)PhoneStatus.RadioPresent);
			Assert.False(PhoneDevice.CellularConnection);
		}

		[Fact]
		public void IdentityComesFromTheCellularLine()
		{
			// These match the manufacturer, model, revision, imei, imsi and number lines of the
			// device file; no line there names the country.
			Assert.Equal("Acme", PhoneDevice.Manufacturer);
			Assert.Equal("Rover 9", PhoneDevice.Model);
			Assert.Equal("1.2.3", PhoneDevice.Revision);
			Assert.Equal("356938035643809", PhoneDevice.IMEI);
			Assert.Equal("262011234567890", PhoneDevice.IMSI);
			Assert.Equal("+4930123456", PhoneDevice.PhoneNumber);
			Assert.Equal(MCC.Germany, PhoneDevice.MCC);
			Assert.Equal("Germany", PhoneDevice.SubscriberCountry);
		}

		/// <summary>
		/// The device file's times are parsed as UTC and marked so, then shifted by the machine's
		/// offset, so the comparison holds in any time zone.
		/// </summary>
		private static DateTime Local(string utc)
		{
			return DateTime.SpecifyKind(DateTime.Parse(utc), DateTimeKind.Utc).ToLocalTime();
		}

		[Fact]
		public void CallHistoryListsTheLogInOrder()
		{
			int shown = -1;
			// The filter value is logged unchanged, and the call returns 0 here.
			Assert.Equal(new[] { "PhoneShowCallLog filter=2" }, Device.Requests(() => shown = Wrapper.PhoneShowCallLog(2)));
			Assert.Equal(0, shown);

			using (Wrapper log = new Wrapper())
			{
				Assert.True(log.Open());
				// Three entries, one for each call line in the device file.
				Assert.Equal(3, log.Count);
				Entry[] entries = log.Entries;
				// Entries is read before Close, and the entries are still used after it.
				log.Close();

				// Entries keep the order of the call lines: missed, incoming, outgoing.
				Entry missed = entries[0], incoming = entries[1], outgoing = entries[2];
				Assert.Equal(Local("2026-12-01 10:00:00"), incoming.StartTime);
				Assert.Equal(Local("2026-12-01 10:05:30"), incoming.EndTime);
				// 10:05:30 minus 10:00:00 is 330 seconds.
				Assert.Equal(TimeSpan.FromSeconds(330), incoming.Duration);

				// Flags: missed 8 (roaming), incoming 2 (connected), outgoing 15 (all four bits).
				Assert.True(missed.Missed && !missed.Incoming && !missed.Outgoing);
				// So bit 8 is Roaming and bit 2 Connected; Ended comes from bit 1 or 4, since
				// flags 15 sets it and neither 2 nor 8 does.
				Assert.True(missed.Roaming && !missed.Connected && !missed.Ended);
				Assert.True(incoming.Incoming && !incoming.Missed && incoming.Connected && !incoming.Ended && !incoming.Roaming);
				Assert.True(outgoing.Outgoing && !outgoing.Incoming && outgoing.Connected && outgoing.Ended && outgoing.Roaming);
				// A missed call counts as incoming in direction though its Incoming flag is false.
				Assert.Equal(CallDirection.Incoming, missed.CallDirection);
				Assert.Equal(CallDirection.Incoming, incoming.CallDirection);
				Assert.Equal(CallDirection.Outgoing, outgoing.CallDirection);

				Assert.Equal(EntryType.Outgoing, outgoing.Type);
				Assert.Equal("Bob Jones", incoming.Name);
				Assert.Equal("+4930222", incoming.Number);
				Assert.Equal("about the offer", incoming.Note);
				Assert.Equal("Carl", outgoing.Name);
			}
		}

		[Fact]
		public void EntryFindsItsOutlookContactByName()
		{
			using (Wrapper log = new Wrapper())
			{
				Assert.True(log.Open());
				Entry[] entries = log.Entries;
				log.Close();

				// The incoming entry's name equals one contact line, and FileAs gives that name
				// back.
				Assert.Equal("Bob Jones", entries[1].FindOutlookContact().FileAs);
				// No name, and a name that no contact has.
				Assert.Null(entries[0].FindOutlookContact());
				Assert.Null(entries[2].FindOutlookContact());
			}
		}
	}
}

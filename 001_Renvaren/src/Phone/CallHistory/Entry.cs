/*
 * Holds one immutable record from the phone call log, built from a native CALLLOGENTRY read by
 * Wrapper, and exposes its times, call type, flag bits and caller strings as read-only properties.
 * Times arrive already converted to local time by the FILETIME Ticks getter. FindOutlookContact
 * links the entry back to a Pocket Outlook contact by name.
 */
using System;
using System.ComponentModel;
using Microsoft.WindowsMobile.PocketOutlook;

namespace Renvaren
{
	namespace Phone.CallHistory
	{
		public class Entry
		{
			#region Public members
			public DateTime StartTime { get { return _StartTime; } }
			public DateTime EndTime { get { return _EndTime; } }
			/// <summary>
			/// Computed from raw ticks, so a start at tick 100 and an end at tick 350 give 250
			/// ticks. The result is negative if the end comes before the start.
			/// </summary>
			public TimeSpan Duration { get { return new TimeSpan(_EndTime.Ticks - _StartTime.Ticks); } }
			public EntryType Type { get { return _Type; } }
			public bool Missed { get { return _Type == EntryType.Missed; } }
			public bool Incoming { get { return (_Type & EntryType.Incoming) != 0; } }
			public bool Outgoing { get { return (_Type & EntryType.Outgoing) != 0; } }
			/// <summary>
			/// Direction comes from the native flag bits rather than from _Type, so a missed call,
			/// whose flags lack the Outgoing bit, reports Incoming.
			/// </summary>
			public CallDirection CallDirection { get { return (_Flags & Wrapper.CallFlags.Outgoing) != 0 ? CallDirection.Outgoing : CallDirection.Incoming; } }
			public bool Connected { get { return (_Flags & Wrapper.CallFlags.Connected) != 0; } }
			public bool Ended { get { return (_Flags & Wrapper.CallFlags.Ended) != 0; } }
			public bool Roaming { get { return (_Flags & Wrapper.CallFlags.Roam) != 0; } }
			public string Name { get { return _Name; } }
			public string Number { get { return _Number; } }
			public string NumberType { get { return _NumberType; } }
			public string Note { get { return _Note; } }
			#endregion

			#region Private members
			private DateTime _StartTime;
			private DateTime _EndTime;
			private EntryType _Type;
			private Wrapper.CallFlags _Flags;
			private string _Name;
			private string _Number;
			private string _NumberType;
			private string _Note;
			#endregion

			#region Public methods
			/// <summary>
			/// Opens a new OutlookSession on each call; pass a session to the overload to reuse one
			/// across lookups.
			/// </summary>
			public Contact FindOutlookContact()
			{
				return FindOutlookContact(new OutlookSession());
			}

			public override int GetHashCode()
			{
				int hash = 8543596;
				hash = hash * 21 + _StartTime.Ticks.GetHashCode();
				hash = hash * 21 + _EndTime.Ticks.GetHashCode();
				hash = hash * 21 + (int)_Type;
				hash = hash * 21 + (int)_Flags;
				return hash;
			}

			/// <summary>
			/// Searches the contacts for one whose FileAs value equals the entry's name, using a
			/// PropertyDescriptor search. It returns null when the name is null or empty or when
			/// nothing matches, and the number is never used for matching.
			/// </summary>
			public Contact FindOutlookContact(OutlookSession session)
			{
				if (!string.IsNullOrEmpty(_Name))
				{
					ContactCollection contacts = session.Contacts.Items;
					PropertyDescriptor pd = TypeDescriptor.GetProperties(typeof(Contact))["FileAs"];
					int index = contacts.Find(pd, _Name);
					if (index >= 0)
						return contacts[index];
				}

				return null;
			}
			#endregion

			#region Private methods
			internal Entry(Wrapper.CALLLOGENTRY entry)
			{
				_StartTime = new DateTime(entry.ftStartTime.Ticks);
				_EndTime = new DateTime(entry.ftEndTime.Ticks);
				// The IOM number is reinterpreted as EntryType without any mapping, so Missed,
				// Incoming and Outgoing depend on the two enums' numeric values lining up.
				_Type = (EntryType)entry.iom;
				_Flags = entry.callFlags;
				_Name = entry.pszName;
				_Number = entry.pszNumber;
				_NumberType = entry.pszNameType;
				_Note = entry.pszNote;
			}
			#endregion

			#region Copy constructor
			/// <summary>
			/// Copies every field. The strings are shared references, which needs no deep copy
			/// because .NET strings are immutable.
			/// </summary>
			public Entry(Entry entry)
			{
				_StartTime = entry.StartTime;
				_EndTime = entry.EndTime;
				_Type = entry._Type;
				_Flags = entry._Flags;
				_Name = entry._Name;
				_Number = entry._Number;
				_NumberType = entry._NumberType;
				_Note = entry._Note;
			}
			#endregion
		}
	}
}

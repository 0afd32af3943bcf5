using System;
using Microsoft.Win32;

namespace Renvaren.Phone
{
	/// <summary>
	/// A caller that the phone reports: its name and number, read from the values "&lt;key name&gt;
	/// Name" and "&lt;key name&gt; Number" under <see cref="Phone.PhoneRegKeyPath"/>.
	/// </summary>
	public class Caller
	{
		internal Caller(string keyName)
		{
			Name = (string)Registry.GetValue(Phone.PhoneRegKeyPath, keyName + " Name", string.Empty);
			Number = (string)Registry.GetValue(Phone.PhoneRegKeyPath, keyName + " Number", string.Empty);
		}

		public string Name { get; private set; }

		public string Number { get; private set; }
	}
}

// Stand-in for the Windows Mobile SDK's Microsoft.WindowsMobile.PocketOutlook: only the members
// that 001_Renvaren calls. The contacts are the "contact=<file as>" lines of the device file named
// by RENVAREN_DEVICE (README gives its format).
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;

namespace Microsoft.WindowsMobile.PocketOutlook
{
	public class Contact
	{
		public string FileAs { get; set; }
	}

	public class ContactCollection
	{
		private readonly List<Contact> m_contacts = new List<Contact>();

		internal ContactCollection(IEnumerable<Contact> contacts)
		{
			m_contacts.AddRange(contacts);
		}

		public Contact this[int index]
		{
			get { return m_contacts[index]; }
		}

		/// <summary>
		/// The index of the first contact whose property equals the key, or -1.
		/// </summary>
		public int Find(PropertyDescriptor property, object key)
		{
			return m_contacts.FindIndex(c => Equals(property.GetValue(c), key));
		}
	}

	public class ContactFolder
	{
		internal ContactFolder(ContactCollection items)
		{
			Items = items;
		}

		public ContactCollection Items { get; private set; }
	}

	public class OutlookSession
	{
		public OutlookSession()
		{
			List<Contact> contacts = new List<Contact>();
			string path = Environment.GetEnvironmentVariable("RENVAREN_DEVICE");
			if (path != null && File.Exists(path))
			{
				foreach (string line in File.ReadAllLines(path))
				{
					if (line.StartsWith("contact="))
						contacts.Add(new Contact { FileAs = line.Substring("contact=".Length) });
				}
			}
			Contacts = new ContactFolder(new ContactCollection(contacts));
		}

		public ContactFolder Contacts { get; private set; }
	}
}

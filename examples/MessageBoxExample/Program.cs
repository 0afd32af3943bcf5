using System;
using System.Windows.Forms;
using Renvaren.Controls.MessageBox;
using MenuItem = Renvaren.Controls.MessageBox.MenuItem;

// Shows a MessageBoxEx with a title, an icon and three items, one of them disabled, and prints
// what the user picked (null after Escape).
static class Program
{
	[STAThread]
	static void Main()
	{
		MenuItem later = new MenuItem("Remind me &later", "later");
		later.Enabled = false;
		MenuItem[] items = { new MenuItem("&Save", "save"), new MenuItem("&Discard", "discard"), later };

		object result = MessageBoxEx.Show("Save the changes to the document?", MessageBoxIcon.Question, items, "save");
		Console.WriteLine("Picked: " + (result ?? "null"));
	}
}

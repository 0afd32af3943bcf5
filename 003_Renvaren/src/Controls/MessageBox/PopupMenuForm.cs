namespace Renvaren.Controls.MessageBox
{
	/// <summary>
	/// Holds the popup menu settings that overlay forms follow.
	/// </summary>
	public static class PopupMenuForm
	{
		public static class Settings
		{
			/// <summary>
			/// When true, a deactivated overlay form keeps its topmost place and only the task bar
			/// is sent back; otherwise the form gives up topmost.
			/// </summary>
			public static bool TopMost { get; set; }
		}
	}
}

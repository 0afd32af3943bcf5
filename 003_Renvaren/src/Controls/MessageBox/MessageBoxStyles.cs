namespace Renvaren.Controls.MessageBox
{
	/// <summary>
	/// Where the icon of a <see cref="MessageBoxEx"/> title is drawn.
	/// </summary>
	public enum MessageBoxIconStyle
	{
		None,
		Left,
		Right
	}

	/// <summary>
	/// How the image of a <see cref="MenuItem"/> is placed relative to its text.
	/// </summary>
	public enum MessageBoxTextImageRelation
	{
		Overlay,
		ImageBeforeText,
		TextBeforeImage
	}
}

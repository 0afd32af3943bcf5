using System;

namespace Renvaren.Drawing
{
	/// <summary>
	/// The corners of a rectangle that are drawn rounded.
	/// </summary>
	[Flags]
	public enum RoundedCornerStyles
	{
		None = 0,
		TopLeft = 1,
		TopRight = 2,
		BottomLeft = 4,
		BottomRight = 8
	}
}

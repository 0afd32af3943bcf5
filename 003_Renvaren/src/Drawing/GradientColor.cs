using System;
using System.Drawing;
using System.Drawing.Drawing2D;

namespace Renvaren.Drawing
{
	/// <summary>
	/// A vertical gradient from a start colour at the top to an end colour at the bottom.
	/// </summary>
	public class GradientColor
	{
		private Color m_startColor;
		private Color m_endColor;

		/// <summary>
		/// Initializes a new instance of the <see cref="GradientColor"/> class.
		/// </summary>
		/// <param name="startColor">The colour at the top.</param>
		/// <param name="endColor">The colour at the bottom.</param>
		public GradientColor(Color startColor, Color endColor)
		{
			m_startColor = startColor;
			m_endColor = endColor;
		}

		/// <summary>
		/// Gets a value indicating whether the gradient can be drawn: both colours are set.
		/// </summary>
		public bool CanDraw
		{
			get { return !m_startColor.IsEmpty && !m_endColor.IsEmpty; }
		}

		/// <summary>
		/// Fills the rectangle with the gradient.
		/// </summary>
		public void Draw(Graphics g, Rectangle rc)
		{
			if (!CanDraw || rc.Width <= 0 || rc.Height <= 0)
				return;

			// The brush spans one pixel more than the rectangle, so its last row gets the end
			// colour and no wrapped start colour.
			Rectangle brushRect = new Rectangle(rc.X, rc.Y - 1, rc.Width, rc.Height + 1);
			using (Brush b = new LinearGradientBrush(brushRect, m_startColor, m_endColor, LinearGradientMode.Vertical))
			{
				g.FillRectangle(b, rc);
			}
		}
	}
}

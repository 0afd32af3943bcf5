/*
 * Carries, as read-only data, everything needed to paint one menu item: the Graphics to draw on,
 * the item's bounds, a normal and a selected set of fore, back and gradient colours, the font and
 * text alignment, the selection flag, a result object, the item's position in the list and whether
 * a title is present. Only code in the same assembly can build one, through the internal
 * constructor. After that every value is fixed, since each property only has a getter.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

using Renvaren.Drawing;
namespace Renvaren.Controls.MessageBox
{
	/// <summary>
	/// Represents the data of an item onmenu
	/// </summary>
	public class MenuItemRenderArgs : EventArgs
	{
		private System.Drawing.Graphics m_graphics;
		private System.Drawing.Rectangle m_bounds;
		private System.Drawing.Color m_foreColor;
		private System.Drawing.Color m_backColor;
		private GradientColor m_backColorGradient;
		private System.Drawing.Color m_selectedForeColor;
		private System.Drawing.Color m_selectedBackColor;
		private GradientColor m_selectedBackColorGradient;
		private System.Drawing.Font m_font;
		private HorizontalAlignment m_textAlign;
		private bool m_selected;
		private object m_defaultResult;
		private int m_itemIndex;
		private int m_itemsCount;
		private bool m_hasTitle;

		/// <summary>
		/// Copies each argument into its field as given, with no null or range checks, so
		/// itemIndex, itemsCount, the font and the colours reach the reader exactly as the caller
		/// passed them.
		/// </summary>
		internal MenuItemRenderArgs(System.Drawing.Graphics gr, System.Drawing.Rectangle bounds, 
			System.Drawing.Color foreColor, System.Drawing.Color backColor, GradientColor backColorGradient, 
			System.Drawing.Color selectedForeColor, System.Drawing.Color selectedBackColor, GradientColor selectedBackColorGradient, 
			System.Drawing.Font font, HorizontalAlignment textAlign, bool selected, object defaultResult, int itemIndex, int itemsCount, 
			bool hasTitle)
		{
			this.m_graphics = gr;
			this.m_bounds = bounds;
			this.m_foreColor = foreColor;
			this.m_backColor = backColor;
			this.m_backColorGradient = backColorGradient;
			this.m_selectedForeColor = selectedForeColor;
			this.m_selectedBackColor = selectedBackColor;
			this.m_selectedBackColorGradient = selectedBackColorGradient;
			this.m_font = font;
			this.m_textAlign = textAlign;
			this.m_selected = selected;
			this.m_defaultResult = defaultResult;
			this.m_itemIndex = itemIndex;
			this.m_itemsCount = itemsCount;
			this.m_hasTitle = hasTitle;
		}

		/// <summary>
		/// Holds the caller's Graphics by reference. This class has no Dispose, so disposing that
		/// surface stays with whoever created it.
		/// </summary>
		public System.Drawing.Graphics Graphics
		{
			get
			{
				return m_graphics;
			}
		}

		public System.Drawing.Rectangle Bounds
		{
			get
			{
				return m_bounds;
			}
		}

		public System.Drawing.Color ForeColor
		{
			get
			{
				return m_foreColor;
			}
		}

		public System.Drawing.Color BackColor
		{
			get
			{
				return m_backColor;
			}
		}

		public GradientColor BackColorGradient
		{
			get
			{
				return m_backColorGradient;
			}
		}

		public System.Drawing.Color SelectedForeColor
		{
			get
			{
				return m_selectedForeColor;
			}
		}

		public System.Drawing.Color SelectedBackColor
		{
			get
			{
				return m_selectedBackColor;
			}
		}

		public GradientColor SelectedBackColorGradient
		{
			get
			{
				return m_selectedBackColorGradient;
			}
		}

		public System.Drawing.Font Font
		{
			get
			{
				return m_font;
			}
		}

		public HorizontalAlignment TextAlign
		{
			get
			{
				return m_textAlign;
			}
		}

		/// <summary>
		/// Both colour sets are always present, and this flag is the only value here that tells
		/// which set applies to the item.
		/// </summary>
		public bool Selected
		{
			get
			{
				return m_selected;
			}
		}

		public object DefaultResult
		{
			get
			{
				return m_defaultResult;
			}
		}

		/// <summary>
		/// ItemIndex and ItemsCount are stored without any check that the index falls below the
		/// count.
		/// </summary>
		public int ItemIndex
		{
			get
			{
				return m_itemIndex;
			}
		}

		public int ItemsCount
		{
			get
			{
				return m_itemsCount;
			}
		}

		public bool HasTitle
		{
			get
			{
				return m_hasTitle;
			}
		}
	}
}

using System;
using System.Drawing;
using System.Windows.Forms;
using Renvaren.Drawing;

namespace Renvaren.Controls.MessageBox
{
	/// <summary>
	/// A message box drawn over the dimmed screen: a title with an icon and a menu of items. The
	/// user picks an item with a click, with the arrow keys and Enter, or with the key of its
	/// underlined character; Escape closes the box without a pick.
	/// </summary>
	/// <example>
	/// <code>
	/// <![CDATA[
	/// object r = MessageBoxEx.Show("Save changes?", MessageBoxIcon.Question,
	///     new MenuItem[] { new MenuItem("&Yes", DialogResult.Yes), new MenuItem("&No", DialogResult.No) },
	///     DialogResult.Yes);
	/// ]]>
	/// </code>
	/// </example>
	public class MessageBoxEx : OverlayForm
	{
		/// <summary>
		/// The look and behaviour shared by every message box.
		/// </summary>
		public static class Settings
		{
			public static Color Foreground { get; set; } = SystemColors.WindowText;
			public static Color Background { get; set; } = SystemColors.Window;
			public static GradientColor BackgroundGradient { get; set; }
			/// <summary>
			/// Adds space below a multiline title.
			/// </summary>
			public static bool MultilineSpace { get; set; }
			/// <summary>
			/// Shows '&amp;' in item texts as it is instead of underlining the next character.
			/// </summary>
			public static bool NoPrefix { get; set; }
			/// <summary>
			/// Marks the item whose result is the default result.
			/// </summary>
			public static bool AutoDefaultButton { get; set; } = true;
		}

		/// <summary>
		/// Sizes in 96-DPI pixels, multiplied by m_scale: the space kept around the box, the
		/// widest box, and the space above and below an item's content.
		/// </summary>
		private const int MARGIN = 10;
		private const int MAX_WIDTH = 320;
		private const int ITEM_PADDING = 8;

		private float m_scale;
		private int m_width;
		private Font m_font = new Font("Tahoma", 10, FontStyle.Regular);
		private TitleElement m_title;
		private MenuItem[] m_items;
		/// <summary>
		/// The items' bounds in client coordinates; the constructor sets their heights and
		/// CalcClientRect their places.
		/// </summary>
		private Rectangle[] m_itemBounds;
		private object m_defaultResult;
		private int m_selected = -1;
		private object m_result;

		/// <summary>
		/// Shows the message box and waits until the user picks an item or presses Escape.
		/// </summary>
		/// <param name="text">The title text; no title is shown when it is empty.</param>
		/// <param name="icon">The icon beside the title.</param>
		/// <param name="items">The menu items.</param>
		/// <param name="defaultResult">The result of the item selected first and marked as default.</param>
		/// <returns>The Result of the picked item, or null when the box was closed with Escape.</returns>
		public static object Show(string text, MessageBoxIcon icon, MenuItem[] items, object defaultResult)
		{
			using (MessageBoxEx box = new MessageBoxEx(text, icon, items, defaultResult))
			{
				box.ShowDialog();
				return box.m_result;
			}
		}

		private MessageBoxEx(string text, MessageBoxIcon icon, MenuItem[] items, object defaultResult)
		{
			// The overlay covers the whole screen.
			StartPosition = FormStartPosition.Manual;
			Bounds = Screen.PrimaryScreen.Bounds;

			m_items = items;
			m_itemBounds = new Rectangle[items.Length];
			m_defaultResult = defaultResult;

			using (Graphics g = CreateGraphics())
			{
				m_scale = g.DpiX / 96f;
				m_width = Math.Min(ClientSize.Width - (int)(2 * MARGIN * m_scale), (int)(MAX_WIDTH * m_scale));

				if (!string.IsNullOrEmpty(text))
				{
					TitleElement.LoadIcons();
					m_title = new TitleElement(this, m_scale, g);
					m_title.Icon = icon;
					m_title.IconStyle = icon == MessageBoxIcon.None ? MessageBoxIconStyle.None : MessageBoxIconStyle.Left;
					m_title.Width = m_width;
					m_title.SetText(text, true);
				}

				for (int i = 0; i < items.Length; i++)
				{
					int height = items[i].Height;
					if (height < 0)
					{
						int imageWidth = items[i].Image != null ? items[i].Image.Width : 0;
						int imageHeight = items[i].Image != null ? items[i].Image.Height : 0;
						Size s = g.MeasureString(items[i].Text, m_font, m_width - imageWidth - (int)(2 * 4 * m_scale), items[i].Multiline);
						height = Math.Max(s.Height, imageHeight) + (int)(2 * ITEM_PADDING * m_scale);
					}
					m_itemBounds[i] = new Rectangle(0, 0, m_width, height);
					items[i].Invalidated += OnItemInvalidated;

					if (m_selected < 0 && items[i].Enabled && Equals(items[i].Result, defaultResult))
						m_selected = i;
				}
			}

			if (m_selected < 0)
				MoveSelection(1);
		}

		/// <summary>
		/// The box, centred: the title above the items.
		/// </summary>
		protected override Rectangle CalcClientRect()
		{
			int height = m_title != null ? m_title.Height : 0;
			foreach (Rectangle r in m_itemBounds)
				height += r.Height;

			Rectangle box = new Rectangle((ClientSize.Width - m_width) / 2, (ClientSize.Height - height) / 2, m_width, height);
			int y = box.Y;
			if (m_title != null)
			{
				m_title.Left = box.X;
				m_title.Top = y;
				y += m_title.Height;
			}
			for (int i = 0; i < m_itemBounds.Length; i++)
			{
				m_itemBounds[i].Location = new Point(box.X, y);
				y += m_itemBounds[i].Height;
			}
			return box;
		}

		protected override void Render(Graphics g, Point offset)
		{
			if (m_title != null)
				m_title.Render(g, offset);

			for (int i = 0; i < m_items.Length; i++)
			{
				Rectangle bounds = m_itemBounds[i];
				bounds.Offset(offset);
				m_items[i].OnRender(new MenuItemRenderArgs(g, bounds,
					Settings.Foreground, Settings.Background, Settings.BackgroundGradient,
					Color.Transparent, Color.Transparent, null,
					m_font, HorizontalAlignment.Center, i == m_selected, m_defaultResult, i, m_items.Length,
					m_title != null));
			}
		}

		protected override bool ProcessCmdKey(ref Message msg, Keys keyData)
		{
			switch (keyData)
			{
				case Keys.Up:
					MoveSelection(-1);
					return true;
				case Keys.Down:
					MoveSelection(1);
					return true;
				case Keys.Enter:
					Pick(m_selected);
					return true;
				case Keys.Escape:
					m_result = null;
					DialogResult = DialogResult.Cancel;
					return true;
			}
			return base.ProcessCmdKey(ref msg, keyData);
		}

		/// <summary>
		/// Picks the first enabled item with the pressed key among its underlined characters.
		/// </summary>
		protected override void OnKeyPress(KeyPressEventArgs e)
		{
			base.OnKeyPress(e);
			if (Settings.NoPrefix || char.IsControl(e.KeyChar))
				return;

			char key = char.ToUpperInvariant(e.KeyChar);
			for (int i = 0; i < m_items.Length; i++)
			{
				if (!m_items[i].Enabled)
					continue;
				foreach (int index in m_items[i].PrefixIndexes)
				{
					if (char.ToUpperInvariant(m_items[i].Text[index]) == key)
					{
						Pick(i);
						return;
					}
				}
			}
		}

		protected override void OnMouseUp(MouseEventArgs e)
		{
			base.OnMouseUp(e);
			for (int i = 0; i < m_items.Length; i++)
			{
				if (m_itemBounds[i].Contains(e.Location))
					Pick(i);
			}
		}

		/// <summary>
		/// Selects the next enabled item in the given direction, if there is one.
		/// </summary>
		private void MoveSelection(int step)
		{
			for (int i = m_selected + step; i >= 0 && i < m_items.Length; i += step)
			{
				if (m_items[i].Enabled)
				{
					int old = m_selected;
					m_selected = i;
					if (old >= 0)
						m_items[old].Invalidate();
					m_items[i].Invalidate();
					return;
				}
			}
		}

		/// <summary>
		/// Closes the box with the item's result; a disabled item can't be picked.
		/// </summary>
		private void Pick(int index)
		{
			if (index < 0 || !m_items[index].Enabled)
				return;
			m_result = m_items[index].Result;
			DialogResult = DialogResult.OK;
		}

		private void OnItemInvalidated(object sender, EventArgs e)
		{
			int i = Array.IndexOf(m_items, sender);
			if (i >= 0 && IsHandleCreated)
				Invalidate(m_itemBounds[i]);
		}

		protected override void Dispose(bool disposing)
		{
			if (disposing)
			{
				foreach (MenuItem item in m_items)
					item.Invalidated -= OnItemInvalidated;
				m_font.Dispose();
				if (m_title != null)
					m_title.Font.Dispose();
			}
			base.Dispose(disposing);
		}
	}
}

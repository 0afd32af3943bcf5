using System;
using System.Diagnostics;
using System.Drawing;
using System.Windows.Forms;
using Renvaren.Controls.MessageBox;
using Xunit;
using MenuItem = Renvaren.Controls.MessageBox.MenuItem;

namespace Renvaren.Tests
{
	public class MessageBoxExTests
	{
		// Shows the box and, once it is on screen, gives xdotool one command a tick (real X input);
		// a box still open after that is closed, so that a failing test ends.
		private static object ShowWithInput(string text, MenuItem[] items, object defaultResult, params string[] input)
		{
			int tick = 0;
			using (Timer timer = new Timer { Interval = 150 })
			{
				timer.Tick += (s, e) =>
				{
					Form box = Application.OpenForms.Count > 0 ? Application.OpenForms[0] as MessageBoxEx : null;
					if (box == null || !box.Visible)
						return;
					if (tick < input.Length)
						Process.Start("xdotool", input[tick]).WaitForExit();
					else if (tick > input.Length + 10)
						box.Close();
					tick++;
				};
				timer.Start();
				return MessageBoxEx.Show(text, MessageBoxIcon.Question, items, defaultResult);
			}
		}

		private static MenuItem[] Items()
		{
			MenuItem later = new MenuItem("Remind me &later", "later") { Enabled = false };
			return new MenuItem[] { new MenuItem("&Save", "save"), later, new MenuItem("&Discard", "discard") };
		}

		[Fact]
		public void TheUserPicksAnItemByKeysPrefixOrClick()
		{
			// Down skips the disabled item.
			Assert.Equal("discard", ShowWithInput("Save?", Items(), "save", "key Down", "key Return"));
			Assert.Equal("save", ShowWithInput("Save?", Items(), "discard", "key Up", "key Up", "key Return"));
			Assert.Equal("discard", ShowWithInput("Save?", Items(), "save", "key d"));
			// The disabled item's key picks nothing; Escape then returns null.
			Assert.Null(ShowWithInput("Save?", Items(), "save", "key l", "key Escape"));
			// A lone item without a title sits in the middle of the screen.
			Rectangle screen = Screen.PrimaryScreen.Bounds;
			string click = string.Format("mousemove {0} {1} click 1", screen.Width / 2, screen.Height / 2);
			Assert.Equal(7, ShowWithInput("", new[] { new MenuItem("OK", 7) }, null, click));
		}

		[Fact]
		public void PrefixMarkersAreStrippedAndIndexed()
		{
			MenuItem item = new MenuItem("&Save && E&xit&", null);
			Assert.Equal("Save & Exit", item.Text);
			Assert.Equal(new[] { 0, 8 }, item.PrefixIndexes);

			MessageBoxEx.Settings.NoPrefix = true;
			try
			{
				MenuItem plain = new MenuItem("Salt && &Pepper", null);
				Assert.Equal("Salt && &Pepper", plain.Text);
				Assert.Empty(plain.PrefixIndexes);
			}
			finally
			{
				MessageBoxEx.Settings.NoPrefix = false;
			}
		}

		// Renders the item on white and gives the leftmost red (image) column and the rightmost
		// dark (text) column.
		private static void RenderItem(MenuItem item, out int imageLeft, out int textRight)
		{
			using (Bitmap bmp = new Bitmap(200, 30))
			using (Graphics g = Graphics.FromImage(bmp))
			using (Font font = new Font("Tahoma", 10))
			{
				g.Clear(Color.White);
				item.OnRender(new MenuItemRenderArgs(g, new Rectangle(0, 0, 200, 30), Color.Black, Color.White, null,
					Color.Transparent, Color.Transparent, null, font, HorizontalAlignment.Left, false, "none", 1, 3, true));
				imageLeft = -1;
				textRight = -1;
				for (int x = 0; x < bmp.Width; x++)
					for (int y = 0; y < bmp.Height; y++)
					{
						Color c = bmp.GetPixel(x, y);
						if (c.R > 200 && c.G < 50 && imageLeft < 0)
							imageLeft = x;
						if (c.R < 100 && c.G < 100)
							textRight = x;
					}
			}
		}

		private static MenuItem ImageItem(MessageBoxTextImageRelation relation, HorizontalAlignment imageAlign)
		{
			Bitmap image = new Bitmap(16, 16);
			using (Graphics g = Graphics.FromImage(image))
				g.Clear(Color.Red);
			// The top-left pixel gives the transparent colour.
			image.SetPixel(0, 0, Color.Magenta);
			return new MenuItem("Open", null) { Image = image, TextImageRelation = relation, ImageAlign = imageAlign };
		}

		[Fact]
		public void ImageAndTextArePlacedByTheirRelation()
		{
			int imageLeft, textRight;

			// Overlay: the image takes the padded row, aligned right: 200 - 4 - 16.
			RenderItem(ImageItem(MessageBoxTextImageRelation.Overlay, HorizontalAlignment.Right), out imageLeft, out textRight);
			Assert.Equal(180, imageLeft);

			// Image before text: the image at the left margin, the text after it.
			RenderItem(ImageItem(MessageBoxTextImageRelation.ImageBeforeText, HorizontalAlignment.Left), out imageLeft, out textRight);
			Assert.Equal(4, imageLeft);

			// Text before image: the image follows the text, not flush right.
			RenderItem(ImageItem(MessageBoxTextImageRelation.TextBeforeImage, HorizontalAlignment.Left), out imageLeft, out textRight);
			Assert.InRange(imageLeft, textRight + 1, 179);
		}

		[Fact]
		public void DisabledItemIsDrawnDimmed()
		{
			int imageLeft, textRight;
			MenuItem item = new MenuItem("Open", null) { Enabled = false };
			RenderItem(item, out imageLeft, out textRight);
			Assert.Equal(-1, textRight);
		}

		private static TitleElement Title(Control parent, MessageBoxIconStyle iconStyle, string text)
		{
			TitleElement title;
			using (Graphics g = parent.CreateGraphics())
				title = new TitleElement(parent, 1f, g);
			title.IconStyle = iconStyle;
			title.Icon = MessageBoxIcon.Question;
			title.Width = 200;
			title.Height = 0;
			title.SetText(text, true);
			return title;
		}

		// The leftmost dark pixel of the title's text, inside its outline.
		private static int TextLeft(TitleElement title)
		{
			using (Bitmap bmp = new Bitmap(title.Width, title.Height))
			using (Graphics g = Graphics.FromImage(bmp))
			{
				title.ForeColor = Color.Black;
				title.BackColor = Color.White;
				title.Render(g, Point.Empty);
				for (int x = 3; x < bmp.Width - 3; x++)
					for (int y = 3; y < bmp.Height - 3; y++)
						if (bmp.GetPixel(x, y).R < 128)
							return x;
				return -1;
			}
		}

		[Fact]
		public void TitleHeightAndMarginsFollowTheIconAndSettings()
		{
			using (Control parent = new Control())
			{
				// At 96 DPI: at least 27 pixels, at least 34 with an icon.
				Assert.Equal(27, Title(parent, MessageBoxIconStyle.None, "Hi").Height);
				Assert.Equal(34, Title(parent, MessageBoxIconStyle.Left, "Hi").Height);

				string text = "A title long enough to wrap over more than one line in the box";
				int height = Title(parent, MessageBoxIconStyle.None, text).Height;
				Assert.True(height > 27);
				MessageBoxEx.Settings.MultilineSpace = true;
				try
				{
					Assert.Equal(height + 50, Title(parent, MessageBoxIconStyle.None, text).Height);
				}
				finally
				{
					MessageBoxEx.Settings.MultilineSpace = false;
				}

				// Left-aligned text starts after a 4-pixel margin, or after 36 beside a left icon.
				Assert.InRange(TextLeft(Title(parent, MessageBoxIconStyle.None, "Hi")), 4, 12);
				Assert.InRange(TextLeft(Title(parent, MessageBoxIconStyle.Left, "Hi")), 36, 44);
			}
		}
	}
}

/*
 * Checks that a class derived from OverlayForm dims the whole screen and draws its own content on
 * top. A borderless white form first covers the primary screen, so the dimmed colour can be
 * measured against a known one. SquareOverlay then uses a centred 100-pixel square both as its
 * client rectangle and as what it paints. Pixels are read back from the screen after Pump lets
 * both forms paint.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using Renvaren.Controls.MessageBox;
using Xunit;

namespace Renvaren.Tests
{
	public class OverlayFormTests
	{
		// A caller's own overlay: a red square in the middle of the dimmed screen.
		private class SquareOverlay : OverlayForm
		{
			/// <summary>
			/// Counts Render calls, so the test can wait until the overlay has drawn at least once.
			/// </summary>
			public int Renders;

			public SquareOverlay()
			{
				// Manual placement lets the Bounds below cover the whole primary screen.
				StartPosition = FormStartPosition.Manual;
				Bounds = Screen.PrimaryScreen.Bounds;
			}

			public Rectangle Square
			{
				// Centred in the client area; for a 1024 by 768 screen this is (462, 334, 100,
				// 100).
				get { return new Rectangle(ClientSize.Width / 2 - 50, ClientSize.Height / 2 - 50, 100, 100); }
			}

			protected override Rectangle CalcClientRect()
			{
				return Square;
			}

			protected override void Render(Graphics g, Point offset)
			{
				Renders++;
				g.FillRectangle(Brushes.Red, Square);
			}
		}

		private static Color ScreenPixel(int x, int y)
		{
			using (Bitmap bmp = new Bitmap(1, 1))
			{
				using (Graphics g = Graphics.FromImage(bmp))
					g.CopyFromScreen(x, y, 0, 0, new Size(1, 1));
				return bmp.GetPixel(0, 0);
			}
		}

		private static void Pump(Func<bool> done)
		{
			// At most 100 rounds of 20 ms, about two seconds; it returns early once done holds,
			// and never fails on its own, so the assertions that follow do the checking.
			for (int i = 0; i < 100 && !done(); i++)
			{
				Application.DoEvents();
				System.Threading.Thread.Sleep(20);
			}
			Application.DoEvents();
		}

		[Fact]
		public void DerivedFormRendersOverTheDimmedScreen()
		{
			using (Form white = new Form { FormBorderStyle = FormBorderStyle.None, BackColor = Color.White, StartPosition = FormStartPosition.Manual, Bounds = Screen.PrimaryScreen.Bounds })
			{
				white.Show();
				Pump(() => ScreenPixel(5, 5).R == 255);

				using (SquareOverlay overlay = new SquareOverlay())
				{
					overlay.Show();
					// Waits until the overlay has rendered and the corner pixel has turned darker
					// than white.
					Pump(() => overlay.Renders > 0 && ScreenPixel(5, 5).R < 255);

					Rectangle square = overlay.Square;
					// The square's centre is pure red, so the dimming does not reach the client
					// rectangle.
					Assert.Equal(Color.FromArgb(255, 0, 0).ToArgb(), ScreenPixel(square.X + 50, square.Y + 50).ToArgb());
					// White dimmed by black at alpha 0xA0: 255 * (255 - 160) / 255 = 95.
					Assert.InRange(ScreenPixel(5, 5).R, 85, 105);
					// The border strips around the client rectangle are darker still.
					Assert.True(ScreenPixel(square.X - 1, square.Y + 50).R < ScreenPixel(5, 5).R);
				}
			}
		}
	}
}

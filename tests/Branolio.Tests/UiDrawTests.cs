/*
 * The design choice kept per user, the icon fallback text, the order of section cards, and the
 * chart's bars ending at its axis.
 * AppConfig writes under the application-data folder, so the tests call TestEnv.Init first, which
 * points it at a temp folder and refuses to run against any other folder. Drawing text and
 * creating controls needs a display under Mono (xvfb-run).
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using Xunit;
using Zenretra.UI;

namespace Branolio.Tests
{
    public class UiDrawTests
    {
        [Fact]
        public void SaveFor_keeps_each_users_design()
        {
            TestEnv.Init();
            string a = "Ram" + Guid.NewGuid().ToString("N").Substring(0, 6), b = "Sita" + Guid.NewGuid().ToString("N").Substring(0, 6);
            try
            {
                Skin.SaveFor(a, true);
                Assert.True(Skin.Classic);
                Skin.SaveFor(b, false);
                Assert.False(Skin.Classic);

                Skin.LoadFor(a.ToUpperInvariant());   // usernames are case-insensitive
                Assert.True(Skin.Classic);
                Skin.LoadFor(b);
                Assert.False(Skin.Classic);
                Skin.LoadFor("nobody" + b);            // nothing stored: Modern
                Assert.False(Skin.Classic);
            }
            finally { Skin.Classic = false; }
        }

        static int Inked(string fallback)
        {
            using (Bitmap bmp = new Bitmap(48, 48))
            {
                using (Graphics g = Graphics.FromImage(bmp))
                {
                    g.Clear(Color.White);
                    Icons.Draw(g, "\uE7BA", fallback, new Rectangle(0, 0, 48, 48), Color.Black, 14f);
                }
                int n = 0;
                for (int x = 0; x < bmp.Width; x++)
                    for (int y = 0; y < bmp.Height; y++)
                        if (bmp.GetPixel(x, y).ToArgb() != Color.White.ToArgb()) n++;
                return n;
            }
        }

        [Fact]
        public void Draw_without_icon_font_draws_the_fallback_text()
        {
            // Only meaningful where Segoe MDL2 Assets is not installed (Linux/Mono).
            if (Icons.Available) return;
            Assert.True(Inked("!") > 0);
            Assert.Equal(0, Inked(string.Empty));
        }

        [Fact]
        public void Sections_stack_in_the_order_added()
        {
            Panel body = new Panel { Size = new Size(800, 2000) };
            Panel first = Section.Auto("Data folder", new FlowLayoutPanel());
            Panel second = Section.Make("Backups", new Panel(), 120);
            Panel third = Section.Auto("Appearance", new FlowLayoutPanel());
            body.Controls.Add(first);
            body.Controls.Add(Section.Gap());
            body.Controls.Add(second);
            body.Controls.Add(Section.Gap());
            body.Controls.Add(third);
            body.PerformLayout();

            Assert.Equal(0, first.Top);
            Assert.True(first.Bottom < second.Top);
            Assert.True(second.Bottom < third.Top);
        }

        [Fact]
        public void Wide_chart_bars_stop_at_the_axis()
        {
            using (BarChart c = new BarChart { Size = new Size(1200, 300) })
            using (Bitmap bmp = new Bitmap(1200, 300))
            {
                c.SetData(new List<string> { "Shrawan" }, new List<double> { 900 }, new List<double> { 900 });
                c.DrawToBitmap(bmp, new Rectangle(0, 0, 1200, 300));
                int left = Ui.S(52), baseline = 300 - Ui.S(26), x = left + (1200 - Ui.S(10) - left) / 4;
                Assert.NotEqual(Color.White.ToArgb(), bmp.GetPixel(x, baseline - 10).ToArgb());
                Assert.Equal(Color.White.ToArgb(), bmp.GetPixel(x, baseline + Ui.S(4) + 3).ToArgb());
            }
        }
    }
}

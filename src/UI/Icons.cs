/*
 * Icons are Segoe MDL2 Assets glyphs (private-use code points). Whether a font is there is read
 * from the installed font families, because Mono quietly substitutes another family for a missing
 * one and would draw empty boxes. Without the icon font, Draw writes the caller's fallback text
 * instead, and Img has no image to offer.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Text;
using System.Windows.Forms;

namespace Zenretra.UI
{
    public static class Icons
    {
        const string FontName = "Segoe MDL2 Assets";
        static HashSet<string> _families;

        // Family names installed on this machine, read once.
        public static bool HasFont(string family)
        {
            if (_families == null)
            {
                HashSet<string> set = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
                try
                {
                    using (InstalledFontCollection fc = new InstalledFontCollection())
                        foreach (FontFamily f in fc.Families) set.Add(f.Name);
                }
                catch { }
                _families = set;
            }
            return _families.Contains(family);
        }

        public static bool Available { get { return HasFont(FontName); } }

        public static Font Font(float size) { return new Font(FontName, size); }

        /// <summary>
        /// The glyph drawn in colour c on a transparent size x size bitmap; null when the icon font
        /// is missing.
        /// </summary>
        public static Image Img(string glyph, Color c, int size)
        {
            if (!Available) return null;
            Bitmap b = new Bitmap(Ui.S(size * 2), Ui.S(size * 2));
            using (Graphics g = Graphics.FromImage(b)) Draw(g, glyph, null, new Rectangle(0, 0, b.Width, b.Height), c, size);
            return b;
        }

        /// <summary>
        /// Draws the glyph centred in r at size points. Without the icon font, the fallback text
        /// is drawn instead in a slightly smaller bold UI font; a null or empty fallback draws
        /// nothing.
        /// </summary>
        public static void Draw(Graphics g, string glyph, string fallback, Rectangle r, Color c, float size)
        {
            const TextFormatFlags f = TextFormatFlags.HorizontalCenter | TextFormatFlags.VerticalCenter |
                                      TextFormatFlags.SingleLine | TextFormatFlags.NoPrefix | TextFormatFlags.NoPadding;
            if (Available && !string.IsNullOrEmpty(glyph))
            {
                using (Font fnt = Font(size)) TextRenderer.DrawText(g, glyph, fnt, r, c, f);
                return;
            }
            if (string.IsNullOrEmpty(fallback)) return;
            using (Font fnt = Ui.F(Math.Max(6f, size * 0.8f), FontStyle.Bold)) TextRenderer.DrawText(g, fallback, fnt, r, c, f);
        }
    }
}

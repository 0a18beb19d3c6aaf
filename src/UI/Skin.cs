/*
 * The two designs, Modern (the default) and Classic. Classic is read when controls are created and
 * painted, and Ui's colour properties switch on it, so a change reaches the screen only once the
 * main window is built again. Each user's choice is kept in AppConfig under a per-user key:
 * SaveFor writes it, and LoadFor reads it back after login. The gloss and strip painters draw
 * fills only; callers add their own borders and text.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using Zenretra.Core;

namespace Zenretra.UI
{
    public static class Skin
    {
        public static bool Classic { get; set; }
        public static string Name { get { return Classic ? "Classic" : "Modern"; } }

        public static readonly Color CSide = Color.FromArgb(214, 228, 247);
        public static readonly Color CAccent = Color.FromArgb(33, 90, 173);
        public static readonly Color CAccentDark = Color.FromArgb(22, 62, 128);
        public static readonly Color CBg = Color.FromArgb(234, 241, 251);
        public static readonly Color CBorder = Color.FromArgb(180, 199, 226);
        public static readonly Color CText = Color.FromArgb(20, 33, 66);
        public static readonly Color CMuted = Color.FromArgb(88, 103, 130);
        public static readonly Color CNavText = Color.FromArgb(16, 38, 92);
        public static readonly Color CNavIcon = Color.FromArgb(41, 92, 170);

        // Getters, because Classic may be set after the class is first used.
        public static Color TopBar { get { return Classic ? Color.FromArgb(235, 242, 252) : Color.White; } }
        public static Color StatusBar { get { return Classic ? Color.FromArgb(226, 235, 248) : Color.White; } }

        // Usernames compare case-insensitively, so the key uses the lower-case name.
        static string Key(string username) { return "Design_" + (username ?? "").Trim().ToLowerInvariant(); }

        /// <summary>Stores the user's design and makes it the current one.</summary>
        public static void SaveFor(string username, bool classic)
        {
            AppConfig.Set(Key(username), classic ? "Classic" : "Modern");
            Classic = classic;
        }

        /// <summary>
        /// Sets Classic from the user's stored choice; Modern when nothing is stored. Called after
        /// login, before each main window is built.
        /// </summary>
        public static void LoadFor(string username)
        {
            Classic = string.Equals(AppConfig.Get(Key(username)), "Classic", StringComparison.OrdinalIgnoreCase);
        }

        // Vertical gradient from top to bottom, with a lighter sheen over the upper half.
        static void Gloss(Graphics g, Rectangle r, int radius, Color top, Color bottom, int shine)
        {
            if (r.Width <= 0 || r.Height <= 0) return;
            Gfx.FillRound(g, r, radius, top, bottom, 90f);
            Rectangle half = new Rectangle(r.X, r.Y, r.Width, Math.Max(1, r.Height / 2));
            GraphicsState st = g.Save();
            g.SmoothingMode = SmoothingMode.AntiAlias;
            using (GraphicsPath p = Gfx.Round(r, radius))
            using (LinearGradientBrush b = new LinearGradientBrush(new Rectangle(half.X, half.Y - 1, half.Width, half.Height + 1),
                       Color.FromArgb(shine, 255, 255, 255), Color.FromArgb(shine / 3, 255, 255, 255), 90f))
            {
                g.SetClip(p, CombineMode.Intersect);
                g.FillRectangle(b, half);
            }
            g.Restore(st);
        }

        public static void GlossBlue(Graphics g, Rectangle r, int radius) { Gloss(g, r, radius, Color.FromArgb(78, 138, 218), CAccent, 110); }
        public static void GlossGold(Graphics g, Rectangle r, int radius) { Gloss(g, r, radius, Color.FromArgb(255, 240, 190), Color.FromArgb(250, 207, 102), 120); }
        public static void GlossWhite(Graphics g, Rectangle r, int radius) { Gloss(g, r, radius, Color.White, Color.FromArgb(219, 232, 250), 150); }

        /// <summary>
        /// Dark-blue header strip of a dashboard box. Only the top corners are rounded, to the
        /// box card's radius.
        /// </summary>
        public static void TitleStrip(Graphics g, Rectangle r)
        {
            if (r.Width <= 0 || r.Height <= 0) return;
            int rad = Ui.S(13);
            GraphicsState st = g.Save();
            g.SmoothingMode = SmoothingMode.AntiAlias;
            using (GraphicsPath p = Gfx.Round(new RectangleF(r.X, r.Y, r.Width, r.Height + rad), rad))
            using (LinearGradientBrush b = new LinearGradientBrush(r, Color.FromArgb(62, 118, 196), CAccentDark, 90f))
            using (SolidBrush sh = new SolidBrush(Color.FromArgb(40, 255, 255, 255)))
            {
                g.SetClip(r, CombineMode.Intersect);
                g.FillPath(b, p);
                g.SetClip(p, CombineMode.Intersect);
                g.FillRectangle(sh, r.X, r.Y, r.Width, r.Height / 2);
            }
            g.Restore(st);
        }

        // Light vertical gradient for the status bar.
        public static void LightStrip(Graphics g, Rectangle r)
        {
            if (r.Width <= 0 || r.Height <= 0) return;
            using (LinearGradientBrush b = new LinearGradientBrush(r, Color.FromArgb(250, 252, 255), Color.FromArgb(220, 231, 247), 90f))
                g.FillRectangle(b, r);
        }

        /// <summary>
        /// Classic ruled table: full cell borders, blue-grey grid lines, light-blue header and
        /// alternate rows. Does nothing in Modern. An entry grid keeps its own font and row height.
        /// </summary>
        public static void StyleGrid(DataGridView g, bool entry)
        {
            if (!Classic) return;
            g.CellBorderStyle = DataGridViewCellBorderStyle.Single;
            g.GridColor = Color.FromArgb(176, 196, 224);
            g.EnableHeadersVisualStyles = false;
            g.ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.Single;
            g.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(214, 228, 247);
            g.ColumnHeadersDefaultCellStyle.SelectionBackColor = Color.FromArgb(214, 228, 247);
            g.ColumnHeadersDefaultCellStyle.ForeColor = CNavText;
            g.DefaultCellStyle.SelectionBackColor = Color.FromArgb(196, 218, 250);
            g.DefaultCellStyle.SelectionForeColor = CText;
            g.DefaultCellStyle.ForeColor = CText;
            g.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(240, 246, 254);
            if (entry) return;
            g.RowTemplate.Height = Ui.S(28);
            g.ColumnHeadersHeight = Ui.S(32);
        }
    }
}

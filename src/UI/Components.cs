/*
 * Paints the dashboard widgets entirely in OnPaint overrides, using only strings, colours and
 * numbers handed in by the caller. HeroBanner and BarChart keep mutable state that is replaced
 * through Set or SetData, and each of those calls invalidates the control so the next paint
 * recomputes the whole layout. KpiCard and QuickTile take all their data in the constructor and
 * never change it, apart from QuickTile's hover flag. Every widget derives from
 * DoubleBufferedPanel, so it is repainted in full on resize. In HeroBanner, the financial-year
 * badge is laid out first, and its left edge then limits where the footer text may go.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;
using System.Windows.Forms;

namespace Zenretra.UI
{
    // Hero banner: rounded image, financial-year badge, alert chip or script footer text
    public class HeroBanner : DoubleBufferedPanel
    {
        /// <summary>
        /// These hold the strings last passed to Set and are empty until then; an empty _alert
        /// makes the banner draw the footer text instead of the alert chip.
        /// </summary>
        string _title = string.Empty, _subtitle = string.Empty, _fy = string.Empty, _range = string.Empty, _alert = string.Empty;
        public HeroBanner() { BackColor = Ui.Bg; }
        /// <summary>
        /// All five strings are replaced together, and nothing is measured here, because OnPaint
        /// measures and positions everything again on each paint.
        /// </summary>
        public void Set(string title, string subtitle, string fy, string range, string alert) { _title = title; _subtitle = subtitle; _fy = fy; _range = range; _alert = alert; Invalidate(); }
        protected override void OnPaint(PaintEventArgs e)
        {
            var g = e.Graphics; g.Clear(Ui.Bg); g.SmoothingMode = SmoothingMode.AntiAlias;
            var rect = new Rectangle(0, 0, Width - 1, Height - 1);
            // The image, or the gradient fallback, is clipped to the rounded outline, and the clip
            // is reset before any text is drawn so the titles and badge are never cut off.
            using (GraphicsPath hp = Gfx.Round(rect, Ui.S(Skin.Classic ? 5 : 18)))
            {
                g.SetClip(hp);
                // If the classic-skin image is missing, the regular one is tried; when both are
                // null, the gradient below is painted instead.
                Image img = Gfx.Logo(Skin.Classic ? "hero_classic" : "hero") ?? Gfx.Logo("hero");
                if (img != null)
                {
                    // Cover scaling takes the larger ratio so the image fills both dimensions,
                    // then right-aligns and vertically centres it and lets the clip trim the
                    // overflow. For example, an 800x200 panel with a 400x200 image gives ratios 2
                    // and 1, so the image is drawn at 800x400 with y of -100.
                    float sc = Math.Max((float)Width / img.Width, (float)Height / img.Height);
                    int iw = (int)(img.Width * sc), ih = (int)(img.Height * sc);
                    g.InterpolationMode = InterpolationMode.HighQualityBicubic;
                    g.DrawImage(img, new Rectangle(Width - iw, (Height - ih) / 2, iw, ih));
                }
                else using (var lb = new LinearGradientBrush(rect, Color.FromArgb(10, 20, 80), Color.FromArgb(30, 60, 170), 0f)) g.FillRectangle(lb, rect);
                g.ResetClip();
            }
            int x = Ui.S(26);
            using (Font t1 = Ui.F(17f, FontStyle.Bold)) TextRenderer.DrawText(g, _title, t1, new Point(x, Ui.S(9)), Color.White, TextFormatFlags.NoPrefix);
            using (Font t2 = Ui.F(10.5f, FontStyle.Regular)) TextRenderer.DrawText(g, _subtitle, t2, new Point(x + 2, Ui.S(43)), Color.FromArgb(191, 219, 254), TextFormatFlags.NoPrefix);

            // financial-year badge
            int rightLimit = Width;
            using (Font fb = Ui.F(10f, FontStyle.Bold)) using (Font fn = Ui.F(10f, FontStyle.Regular))
            {
                // The badge width is the icon space plus the measured widths of the year and range
                // texts, and the badge is anchored to the right edge, so it grows leftward as the
                // text gets longer.
                Size s1 = TextRenderer.MeasureText(_fy, fb), s2 = TextRenderer.MeasureText(_range, fn);
                int bw = Ui.S(40) + s1.Width + s2.Width + Ui.S(8);
                var badge = new Rectangle(Width - bw - Ui.S(18), Ui.S(10), bw, Ui.S(28));
                // The badge's left edge is kept so the footer text placed later can stay clear of
                // it.
                rightLimit = badge.X;
                Gfx.FillRound(g, badge, Ui.S(14), Color.FromArgb(60, 255, 255, 255), null, 0f);
                Gfx.DrawRound(g, badge, Ui.S(14), Color.FromArgb(70, 255, 255, 255), 1f);
                Icons.Draw(g, "\uE787", string.Empty, new Rectangle(badge.X + Ui.S(10), badge.Y, Ui.S(20), badge.Height), Color.White, 10f);
                // Each text is vertically centred by its own measured height, and the range string
                // starts right where the measured year text ends.
                TextRenderer.DrawText(g, _fy, fb, new Point(badge.X + Ui.S(36), badge.Y + (badge.Height - s1.Height) / 2), Color.White, TextFormatFlags.NoPrefix);
                TextRenderer.DrawText(g, _range, fn, new Point(badge.X + Ui.S(36) + s1.Width, badge.Y + (badge.Height - s2.Height) / 2), Color.FromArgb(203, 213, 245), TextFormatFlags.NoPrefix);
            }

            // A non-empty alert always wins, so the chip and the footer text never appear
            // together.
            if (_alert != string.Empty)
            {
                using (Font fa = Ui.F(9f, FontStyle.Bold))
                {
                    Size sa = TextRenderer.MeasureText(_alert, fa);
                    // The chip is sized from the measured alert text plus room for the icon on its
                    // left, and sits right-aligned below the badge row.
                    var chip = new Rectangle(Width - sa.Width - Ui.S(60), Ui.S(42), sa.Width + Ui.S(42), Ui.S(26));
                    Gfx.FillRound(g, chip, Ui.S(13), Color.FromArgb(254, 243, 199), null, 0f);
                    Icons.Draw(g, "\uE7BA", "!", new Rectangle(chip.X + Ui.S(8), chip.Y, Ui.S(20), chip.Height), Color.FromArgb(180, 83, 9), 9.5f);
                    TextRenderer.DrawText(g, _alert, fa, new Rectangle(chip.X + Ui.S(32), chip.Y, sa.Width + 4, chip.Height),
                        Color.FromArgb(146, 64, 14), TextFormatFlags.NoPrefix | TextFormatFlags.VerticalCenter);
                }
            }
            else
            {
                g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAliasGridFit;
                using (Font sf = new Font(Icons.HasFont("Segoe Script") ? "Segoe Script" : "Segoe UI", 13f, FontStyle.Italic))
                using (SolidBrush br = new SolidBrush(Color.FromArgb(235, 240, 255)))
                {
                    // GDI+ MeasureString and DrawString are used here, with the AntiAliasGridFit
                    // hint set just above, so the measurement and the drawing agree.
                    SizeF sz = g.MeasureString("Grow Your Business with BRANOLIO...", sf);
                    float preferred = Width * 0.42f;
                    // The start is at least 42% of the width, or further right if that still ends
                    // the text 40 scaled units before the badge. For example, a preferred 420 and
                    // a right-anchored 360 give a start of 420. The text is drawn only when that
                    // start is past 380 scaled units and the text ends 16 before the badge;
                    // otherwise it is left out.
                    float start = Math.Max(preferred, rightLimit - sz.Width - Ui.S(40));
                    if (start > Ui.S(380) && start + sz.Width < rightLimit - Ui.S(16))
                        g.DrawString("Grow Your Business with BRANOLIO...", sf, br, start, Height - sz.Height - Ui.S(10));
                }
            }
        }
    }

    // KPI metric card: icon, label, value, coloured trend, accent stripe + sparkline
    public class KpiCard : DoubleBufferedPanel
    {
        /// <summary>
        /// Every field is readonly, so showing different figures needs a new card.
        /// </summary>
        readonly string _label, _value, _trend, _glyph;
        /// <summary>
        /// The sign of _dir alone picks the trend colour: positive is green, negative is red, and
        /// zero is muted.
        /// </summary>
        readonly int _dir;
        readonly Color _accent;
        readonly List<double> _spark;
        readonly bool _neg;
        public KpiCard(string label, string value, string trend, int dir, Color accent, string glyph, List<double> spark = null, bool negative = false)
        {
            // A null spark list becomes an empty one, so OnPaint can read Count without a null
            // check.
            _label = label; _value = value; _trend = trend; _dir = dir; _accent = accent; _glyph = glyph; _spark = spark ?? new List<double>(); _neg = negative;
            Dock = DockStyle.Fill; BackColor = Ui.Bg; Margin = new Padding(Ui.S(6));
            Resize += (s, e) => Invalidate();
        }
        public string Label { get { return _label; } }
        public Color Accent { get { return _accent; } }
        public string Glyph { get { return _glyph; } }
        protected override void OnPaint(PaintEventArgs e)
        {
            var g = e.Graphics; g.Clear(Ui.Bg); g.SmoothingMode = SmoothingMode.AntiAlias;
            var card = new Rectangle(0, 0, Width, Height);
            Gfx.Card(g, card, Ui.S(14));
            if (Skin.Classic)
                using (var hg = new LinearGradientBrush(new Rectangle(1, 1, Width - 2, Height - 2), Color.White, Color.FromArgb(240, 245, 253), 90f))
                    g.FillRectangle(hg, 1, 1, Width - 2, Height - 2);

            // The clip path is inset slightly, so the accent stripe and sparkline fill follow the
            // card's rounded corners. The stripe runs along the top in the classic skin and down
            // the left edge otherwise.
            using (GraphicsPath cp = Gfx.Round(new RectangleF(1, 1, Width - 3, Height - 4), Ui.S(14)))
            {
                g.SetClip(cp);
                using (var ab = new SolidBrush(_accent))
                    if (Skin.Classic) g.FillRectangle(ab, 0, 0, Width, Ui.S(4));
                    else g.FillRectangle(ab, 0, 0, Ui.S(4), Height);

                // sparkline
                if (_spark.Count >= 2)
                {
                    // The minimum and maximum normalise the series into the amplitude band. A flat
                    // series, with a range under 1e-9, is given a range of 1 so the division never
                    // hits zero, and its line then sits on the bottom.
                    double mn = Enumerable.Min(_spark), mx = Enumerable.Max(_spark);
                    if (mx - mn < 1e-9) mx = mn + 1;
                    float px = Ui.S(14), w = Width - Ui.S(14) * 2, bottom = Height - Ui.S(10), amp = Ui.S(20);
                    // The sparkline is skipped entirely on cards that are too short or too narrow.
                    if (Height >= Ui.S(118) && w >= Ui.S(40))
                    {
                        var pts = new List<PointF>();
                        for (int i = 0; i < _spark.Count; i++)
                            pts.Add(new PointF(px + w * i / (_spark.Count - 1), bottom - (float)((_spark[i] - mn) / (mx - mn)) * amp));
                        // Two extra corners below the baseline close the curve into an area, which
                        // the gradient fills from alpha 70 at the top fading to 0 at the bottom.
                        var poly = new List<PointF>(pts); poly.Add(new PointF(px + w, bottom + Ui.S(6))); poly.Add(new PointF(px, bottom + Ui.S(6)));
                        using (var lb = new LinearGradientBrush(new RectangleF(px, bottom - amp - 2, w, amp + Ui.S(10)), Color.FromArgb(70, _accent), Color.FromArgb(0, _accent), 90f))
                            g.FillPolygon(lb, poly.ToArray());
                        using (var pen = new Pen(_accent, Ui.S(2)) { LineJoin = LineJoin.Round }) g.DrawCurve(pen, pts.ToArray(), 0.4f);
                    }
                }
                g.ResetClip();
            }

            // icon badge
            int size = Ui.S(46);
            var iconR = new Rectangle(Ui.S(20), Ui.S(20), size, size);
            if (Skin.Classic)
            {
                Icons.Draw(g, _glyph, string.Empty, iconR, _accent, 19f);
            }
            else
            {
                using (var badgeB = new LinearGradientBrush(iconR, Gfx.Mix(_accent, Color.White, .15f), _accent, 45f)) g.FillEllipse(badgeB, iconR);
                Icons.Draw(g, _glyph, string.Empty, iconR, Color.White, 15f);
            }

            // The text column starts to the right of the icon badge, and tw bounds both the
            // label's ellipsis and the shrinking of the value font.
            int tx = Ui.S(80), tw = Width - tx - Ui.S(10);
            using (Font lf = Ui.F(10.5f, Skin.Classic ? FontStyle.Bold : FontStyle.Regular))
                TextRenderer.DrawText(g, _label, lf, new Rectangle(tx, Ui.S(18), tw, Ui.S(22)), Skin.Classic ? Skin.CNavText : Ui.Text, TextFormatFlags.EndEllipsis | TextFormatFlags.NoPrefix);
            float valueFontSize = 17f;
            Font vf = Ui.F(valueFontSize, FontStyle.Bold);
            // The value font drops one point at a time from 17 until the text fits tw, stopping at
            // 10 even if it still overflows; each font it replaces is disposed.
            while (valueFontSize > 10f && TextRenderer.MeasureText(_value, vf, Size.Empty, TextFormatFlags.NoPrefix).Width > tw) { valueFontSize--; vf.Dispose(); vf = Ui.F(valueFontSize, FontStyle.Bold); }
            TextRenderer.DrawText(g, _value, vf, new Rectangle(tx - Ui.S(2), Ui.S(42), tw + Ui.S(4), Ui.S(34)),
                _neg ? Ui.Danger : Ui.Text, TextFormatFlags.NoPrefix | TextFormatFlags.VerticalCenter);
            vf.Dispose();
            Color tc = _dir > 0 ? Ui.Success : _dir < 0 ? Ui.Danger : Ui.Muted;
            // Only the exact text "No change" with a zero direction gets a dash prefix; any other
            // trend string is shown as given.
            string trendText = _dir == 0 && _trend == "No change" ? "— No change" : _trend;
            using (Font lf = Ui.F(9f, FontStyle.Regular))
                TextRenderer.DrawText(g, trendText, lf, new Rectangle(tx, Ui.S(80), Width - tx - Ui.S(10), Ui.S(20)), tc, TextFormatFlags.EndEllipsis | TextFormatFlags.NoPrefix);
        }
    }

    // Quick-action tile: rounded coloured icon badge + title + hint
    public class QuickTile : DoubleBufferedPanel
    {
        readonly string _title, _hint, _glyph;
        readonly Color _a, _b;
        /// <summary>
        /// Mouse enter and leave toggle this flag. It lifts the modern card and its contents and
        /// switches the classic panel to the gold fill and border.
        /// </summary>
        bool _hover;
        public QuickTile(string title, string hint, string glyph, Color a, Color b, Action click)
        {
            _title = title; _hint = hint; _glyph = glyph; _a = a; _b = b;
            Dock = DockStyle.Fill; BackColor = Ui.Bg; Cursor = Cursors.Hand; Margin = new Padding(Ui.S(5));
            MouseEnter += (s, e) => { _hover = true; Invalidate(); };
            MouseLeave += (s, e) => { _hover = false; Invalidate(); };
            // Every click on the panel invokes the action passed to the constructor.
            Click += (s, e) => click();
            Resize += (s, e) => Invalidate();
        }
        protected override void OnPaint(PaintEventArgs e)
        {
            var g = e.Graphics; g.Clear(Ui.Bg);
            int lift = _hover ? Ui.S(2) : 0;
            if (Skin.Classic)
            {
                var panel = new Rectangle(0, Ui.S(2), Width, Height - Ui.S(2));
                if (_hover) Skin.GlossGold(g, panel, Ui.S(4)); else Skin.GlossWhite(g, panel, Ui.S(4));
                Gfx.DrawRound(g, panel, Ui.S(4), _hover ? Color.FromArgb(227, 180, 72) : Color.FromArgb(157, 181, 220), 1f);
                var iconR = new Rectangle((Width - Ui.S(38)) / 2, Ui.S(12), Ui.S(38), Ui.S(38));
                // The first character of the title is passed as the second argument to Icons.Draw
                // in both branches, so the title must have at least one character.
                Icons.Draw(g, _glyph, _title.Substring(0, 1), iconR, _a, 19f);
                using (Font tf = Ui.F(10.5f, FontStyle.Bold))
                    TextRenderer.DrawText(g, _title, tf, new Rectangle(2, Ui.S(54), Width - 4, Ui.S(20)), Skin.CNavText, TextFormatFlags.EndEllipsis | TextFormatFlags.HorizontalCenter | TextFormatFlags.NoPrefix);
                using (Font hl = Ui.F(8.5f, FontStyle.Regular))
                    TextRenderer.DrawText(g, _hint, hl, new Rectangle(2, Ui.S(74), Width - 4, Ui.S(16)), Skin.CMuted, TextFormatFlags.EndEllipsis | TextFormatFlags.HorizontalCenter | TextFormatFlags.NoPrefix);
                // The classic skin returns here, so everything below draws only the modern layout.
                return;
            }
            // The card normally starts two scaled units down and is raised by lift on hover; the
            // icon and texts below subtract the same lift, so they move with it.
            Gfx.Card(g, new Rectangle(0, Ui.S(2) - lift, Width, Height - Ui.S(2)), Ui.S(14));
            if (_hover) Gfx.DrawRound(g, new Rectangle(1, Ui.S(2) - lift + 1, Width - 2, Height - Ui.S(5)), Ui.S(14), Color.FromArgb(160, _a), 1.5f);
            int size = Ui.S(38);
            var iconR2 = new Rectangle((Width - size) / 2, Ui.S(12) - lift, size, size);
            // The icon badge uses both tile colours, _b and _a, while the hover outline above uses
            // _a at alpha 160.
            Gfx.FillRound(g, iconR2, Ui.S(10), _b, _a, 90f);
            Icons.Draw(g, _glyph, _title.Substring(0, 1), iconR2, Color.White, 13f);
            using (Font tf = Ui.F(10.5f, FontStyle.Bold))
                TextRenderer.DrawText(g, _title, tf, new Rectangle(2, Ui.S(54) - lift, Width - 4, Ui.S(20)), Ui.Text, TextFormatFlags.EndEllipsis | TextFormatFlags.HorizontalCenter | TextFormatFlags.NoPrefix);
            using (Font hl = Ui.F(8.5f, FontStyle.Regular))
                TextRenderer.DrawText(g, _hint, hl, new Rectangle(2, Ui.S(74) - lift, Width - 4, Ui.S(16)), Ui.Muted, TextFormatFlags.EndEllipsis | TextFormatFlags.HorizontalCenter | TextFormatFlags.NoPrefix);
        }
    }

    /// <summary>
    /// DoubleBuffered paints off-screen to avoid flicker, and ResizeRedraw makes every size change
    /// repaint the whole control.
    /// </summary>
    public class DoubleBufferedPanel : Panel
    {
        public DoubleBufferedPanel() { DoubleBuffered = true; ResizeRedraw = true; }
    }

    // Twin-series grouped bar chart with legend
    public class BarChart : DoubleBufferedPanel
    {
        /// <summary>
        /// One font instance is shared by every chart, for axis values, month labels, the legend
        /// and the empty message.
        /// </summary>
        readonly static Font F = Ui.F(8.5f, FontStyle.Regular);
        /// <summary>
        /// SalesColor fills the sales bars and PurchaseColor the purchase bars, matching the legend's dots.
        /// </summary>
        readonly static Color SalesColor = Color.FromArgb(59, 91, 255), PurchaseColor = Color.FromArgb(155, 109, 255);
        List<string> _labels = new List<string>();
        List<double> _sales = new List<double>(), _purchases = new List<double>();
        public BarChart() { BackColor = Color.White; }
        /// <summary>
        /// The lists are stored by reference; a and b are indexed by label position, so each needs
        /// at least as many entries as labels.
        /// </summary>
        public void SetData(List<string> labels, List<double> a, List<double> b)
        {
            _labels = labels; _sales = a; _purchases = b; Invalidate();
        }
        /// <summary>
        /// Values are abbreviated in crore (1e7), lakh (1e5) and thousands, with at most one
        /// decimal place. For example, 2,350,000 becomes "23.5 L" and 950 becomes "950".
        /// </summary>
        static string Short(double v)
        {
            if (v >= 1e7) return (v / 1e7).ToString("0.#") + " Cr";
            if (v >= 1e5) return (v / 1e5).ToString("0.#") + " L";
            if (v >= 1e3) return (v / 1e3).ToString("0.#") + " K";
            return v.ToString("0");
        }
        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            var g = e.Graphics; g.SmoothingMode = SmoothingMode.AntiAlias;
            // Without labels, nothing but the message is drawn.
            if (_labels.Count == 0)
            {
                TextRenderer.DrawText(g, "No fiscal year selected.", F, new Point(10, 10), Ui.Muted);
                return;
            }
            // baseline is the y coordinate of the bars' foot and padT the upper plot bound, so bar
            // heights are scaled to baseline minus padT.
            int left = Ui.S(52), baseline = Height - Ui.S(26), padT = Ui.S(24), right = Width - Ui.S(10);
            // The floor of 1000 gives an empty or tiny data set a usable scale, and DefaultIfEmpty
            // stops Max from throwing on an empty list.
            double max = Math.Max(1000, Math.Max(_sales.DefaultIfEmpty(0).Max(), _purchases.DefaultIfEmpty(0).Max()));
            // The axis maximum is rounded up to a multiple of the largest power of ten not above
            // max. For example, 43,200 gives a step of 10,000 and an axis top of 50,000, so the
            // grid labels read 0, 12.5 K, 25 K, 37.5 K and 50 K.
            double step = Math.Pow(10, Math.Floor(Math.Log10(max)));
            double axisMax = Math.Ceiling(max / step) * step;
            using (var gp = new Pen(Color.FromArgb(226, 232, 240)))
            {
                for (int i = 0; i <= 4; i++)
                {
                    // Five gridlines are spaced evenly from the baseline up to padT, each with its
                    // value right-aligned in the left margin and centred on the line.
                    int y = baseline - (int)((baseline - padT) * i / 4.0);
                    g.DrawLine(gp, left, y, right, y);
                    TextRenderer.DrawText(g, Short(axisMax * i / 4.0), F, new Rectangle(0, y - 8, left - 6, 16), Ui.Muted, TextFormatFlags.Right);
                }
            }
            int n = _labels.Count;
            // Each label gets an equal group width. The two bars take 32% of it each, the first
            // starts 16% in, and the second follows 3 pixels later.
            float groupW = (float)(right - left) / n, bar = groupW * 0.32f;
            // Bars are clipped at the baseline, whatever their corner radius.
            g.SetClip(Rectangle.FromLTRB(left, 0, right, baseline + 1));
            for (int i = 0; i < n; i++)
            {
                float x = left + i * groupW + groupW * 0.16f;
                // Heights are proportional to the rounded axis top; bars under one pixel,
                // including negative values, are not drawn.
                float ha = (float)((baseline - padT) * _sales[i] / axisMax), hb = (float)((baseline - padT) * _purchases[i] / axisMax);
                int r = Math.Max(2, (int)(bar / 3f));
                // Each bar rectangle extends r below the baseline so its rounded bottom corners
                // fall outside the plot, where the clip cuts them off.
                if (ha >= 1) Gfx.FillRound(g, new Rectangle((int)x, (int)(baseline - ha), (int)bar, (int)ha + r), r, Color.FromArgb(96, 125, 255), SalesColor, 90f);
                if (hb >= 1) Gfx.FillRound(g, new Rectangle((int)(x + bar + 3), (int)(baseline - hb), (int)bar, (int)hb + r), r, Color.FromArgb(185, 150, 255), PurchaseColor, 90f);
            }
            g.ResetClip();
            // labels — shortened when they do not fit the group width
            for (int i = 0; i < n; i++)
            {
                string lab = _labels[i];
                // A label is cut to four characters only when it is too wide and longer than four;
                // shorter labels are drawn whole even if they overflow.
                if (TextRenderer.MeasureText(lab, F).Width > groupW - 2 && lab.Length > 4) lab = lab.Substring(0, 4);
                TextRenderer.DrawText(g, lab, F, new Rectangle((int)(left + i * groupW), baseline + 6, (int)groupW, 16),
                    Ui.Muted, TextFormatFlags.HorizontalCenter | TextFormatFlags.NoPrefix | TextFormatFlags.SingleLine);
            }
            // A background strip lies under the baseline, and the axis line is drawn over it.
            using (var bg = new SolidBrush(BackColor)) g.FillRectangle(bg, left, baseline + 1, right - left, Ui.S(4));
            using (var ax = new Pen(Color.FromArgb(203, 213, 225))) g.DrawLine(ax, left, baseline, right, baseline);

            // legend
            using (var ba = new SolidBrush(SalesColor)) g.FillEllipse(ba, right - Ui.S(170), 4, Ui.S(12), Ui.S(12));
            // The legend entries sit at fixed offsets from the right edge, so they move with the
            // chart's width.
            TextRenderer.DrawText(g, "Sales", F, new Point(right - Ui.S(152), 2), Ui.Text);
            using (var bb = new SolidBrush(PurchaseColor)) g.FillEllipse(bb, right - Ui.S(95), 4, Ui.S(12), Ui.S(12));
            TextRenderer.DrawText(g, "Purchase", F, new Point(right - Ui.S(77), 2), Ui.Text);
        }
    }
}

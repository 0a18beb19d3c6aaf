/*
 * Custom-painted controls that redraw themselves from a few state flags. Mouse and enable
 * overrides update the hover and pressed flags and call Invalidate, and OnPaint reads those flags
 * together with Skin.Classic to pick a glossy, gradient or flat fill. The rounded controls first
 * clear to Gfx.BackOf(this), so the area outside their curves takes that background colour. Every
 * NavButton shares the static Collapsed flag, so a single assignment switches the whole sidebar
 * between icon-only and captioned drawing.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;

namespace Zenretra.UI
{
    /// <summary>Owner-drawn custom controls that give the app its modern look: gradient buttons with antialiased
    /// rounded corners, navigation buttons with a highlighted active state, and a gradient panel — all drawn over the
    /// parent's background colour.</summary>
    public class RoundButton : Button
    {
        /// <summary>
        /// Kind picks the paint branch. Under Skin.Classic, Primary, Secondary and Danger get
        /// gloss. Otherwise Primary gets a two-colour gradient, and every other kind gets a flat
        /// fill based on BackColor and FlatAppearance.BorderColor.
        /// </summary>
        public Ui.BtnKind Kind;
        public string Glyph;                          // optional Segoe MDL2 icon shown before the text
        /// <summary>
        /// Set only by the mouse overrides and read only in OnPaint; each change calls Invalidate
        /// so the new state is drawn.
        /// </summary>
        private bool _hover, _down;

        public RoundButton()
        {
            // UserPaint with double buffering lets OnPaint own every pixel without flicker, and
            // ResizeRedraw repaints on each resize because the rounded shape depends on Width and
            // Height.
            SetStyle(ControlStyles.UserPaint | ControlStyles.ResizeRedraw | ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer, true);
            UseMnemonic = false;
        }
        /// <summary>
        /// With mnemonics off, an escaped "&amp;&amp;" in Text would show doubled, so it is
        /// collapsed: "Save &amp;&amp; Close" displays as "Save &amp; Close".
        /// </summary>
        private string Shown { get { return (Text ?? string.Empty).Replace("&&", "&"); } }
        protected override void OnMouseEnter(EventArgs e) { _hover = true; Invalidate(); base.OnMouseEnter(e); }
        /// <summary>
        /// Leaving also clears _down, so a press dragged off the button is not left drawn as
        /// pressed.
        /// </summary>
        protected override void OnMouseLeave(EventArgs e) { _hover = false; _down = false; Invalidate(); base.OnMouseLeave(e); }
        protected override void OnMouseDown(MouseEventArgs e) { _down = true; Invalidate(); base.OnMouseDown(e); }
        protected override void OnMouseUp(MouseEventArgs e) { _down = false; Invalidate(); base.OnMouseUp(e); }
        protected override void OnEnabledChanged(EventArgs e) { Invalidate(); base.OnEnabledChanged(e); }

        /// <summary>
        /// Width is text plus Ui.S(22) when a Glyph is set, plus horizontal padding and Ui.S(10),
        /// never below MinimumSize.Width; height stays the current Height unless MinimumSize is
        /// taller.
        /// </summary>
        public override Size GetPreferredSize(Size proposed)
        {
            Size text = TextRenderer.MeasureText(Shown, Font, Size.Empty, TextFormatFlags.NoPrefix);
            int icon = string.IsNullOrEmpty(Glyph) ? 0 : Ui.S(22);
            return new Size(Math.Max(MinimumSize.Width, text.Width + icon + Padding.Horizontal + Ui.S(10)),
                            Math.Max(MinimumSize.Height, Height));
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            Graphics g = e.Graphics;
            // Clearing first fills the corners outside the rounded shape with the background
            // colour instead of leaving stale pixels.
            g.Clear(Gfx.BackOf(this));
            Rectangle r = new Rectangle(0, 0, Width, Height);
            int rad = Ui.S(8);
            Color fg = ForeColor;

            // The disabled look takes precedence over Kind, hover and press.
            if (!Enabled)
            {
                Gfx.FillRound(g, r, rad, Color.FromArgb(241, 245, 249));
                Gfx.DrawRound(g, r, rad, Color.FromArgb(226, 232, 240));
                fg = Color.FromArgb(148, 163, 184);
            }
            else if (Skin.Classic && (Kind == Ui.BtnKind.Primary || Kind == Ui.BtnKind.Secondary || Kind == Ui.BtnKind.Danger))
            {
                // classic skin: glossy buttons with a gold rim on hover; the primary action is the blue button
                int crad = Ui.S(3);
                // Primary is blue at rest and gold on hover; Secondary and Danger are white at
                // rest and gold on hover.
                if (Kind == Ui.BtnKind.Primary) { if (!_hover) Skin.GlossBlue(g, r, crad); else Skin.GlossGold(g, r, crad); }
                else if (_hover) Skin.GlossGold(g, r, crad);
                else Skin.GlossWhite(g, r, crad);
                // Pressing lays translucent black (alpha 30) over whichever gloss was drawn.
                if (_down) Gfx.FillRound(g, r, crad, Color.FromArgb(30, 0, 0, 0));
                Gfx.DrawRound(g, r, crad, Kind == Ui.BtnKind.Primary && !_hover ? Skin.CAccentDark :
                    _hover ? Color.FromArgb(227, 180, 72) : Color.FromArgb(111, 143, 191));
                // Danger keeps ForeColor in the classic skin; only Primary and Secondary replace
                // it.
                if (Kind == Ui.BtnKind.Primary) fg = _hover ? Skin.CNavText : Color.White;
                else if (Kind == Ui.BtnKind.Secondary) fg = Skin.CNavText;
            }
            else if (Kind == Ui.BtnKind.Primary)
            {
                Color c1 = Gfx.Blue, c2 = Gfx.Violet;
                if (_hover) { c1 = Gfx.Mix(c1, Color.White, 0.10f); c2 = Gfx.Mix(c2, Color.White, 0.10f); }
                // When pressed while hovered, both adjustments apply in order: lighten by 0.10,
                // then darken that result by 0.12.
                if (_down) { c1 = Gfx.Mix(c1, Color.Black, 0.12f); c2 = Gfx.Mix(c2, Color.Black, 0.12f); }
                Gfx.FillRound(g, r, rad, c1, c2);
            }
            else
            {
                // Success hovers by lightening its own BackColor, Danger and the rest use fixed
                // hover tints, and pressing darkens whichever fill was chosen by 0.06.
                Color fill = BackColor, border = FlatAppearance.BorderColor;
                if (Kind == Ui.BtnKind.Success) fill = _hover ? Gfx.Mix(BackColor, Color.White, 0.10f) : BackColor;
                else if (_hover) fill = Kind == Ui.BtnKind.Danger ? Color.FromArgb(254, 242, 242) : Color.FromArgb(239, 244, 255);
                if (_down) fill = Gfx.Mix(fill, Color.Black, 0.06f);
                Gfx.FillRound(g, r, rad, fill);
                Gfx.DrawRound(g, r, rad, _hover && Kind == Ui.BtnKind.Secondary ? Color.FromArgb(147, 176, 247) : border);
            }
            // The focus ring is inset 2 px with radius rad - 2 so it sits inside the border.
            if (Focused && ShowFocusCues)
                Gfx.DrawRound(g, new Rectangle(2, 2, Width - 4, Height - 4), rad - 2, Color.FromArgb(120, Gfx.Blue));

            Size sz = TextRenderer.MeasureText(Shown, Font, Size.Empty, TextFormatFlags.NoPrefix);
            // The glyph slot is reserved only if an icon can be drawn; when Icons.Available is
            // false and Icons.Img returns null, the width is 0 and the text centres alone without
            // a blank gap.
            int icon = string.IsNullOrEmpty(Glyph) || (!Icons.Available && Icons.Img(Glyph, fg, 8) == null) ? 0 : Ui.S(22);
            // Icon and text are centred as one block: width 120, text 60, icon 22 gives x = 19, so
            // the icon starts at 19 and the text at 41.
            int x = (Width - sz.Width - icon) / 2;
            if (icon > 0) Icons.Draw(g, Glyph, null, new Rectangle(x, 0, Ui.S(18), Height), fg, 10f);
            TextRenderer.DrawText(g, Shown, Font, new Rectangle(x + icon, 0, sz.Width + 2, Height), fg,
                TextFormatFlags.NoPrefix | TextFormatFlags.SingleLine | TextFormatFlags.VerticalCenter);
        }
    }

    /// <summary>Sidebar navigation button: icon and caption, a highlighted pill when active, optional chevron for
    /// module headers and tree connectors for indented sub-items.</summary>
    public class NavButton : Button
    {
        public string Glyph;
        public string Fallback;
        public string Caption;
        public bool Active;
        public bool IsHeader;
        public bool Expanded;
        public bool Indent;
        private bool _hover;
        /// <summary>
        /// Static, so setting it affects every NavButton; each one picks it up on its next paint.
        /// </summary>
        public static bool Collapsed;
        public bool HasActiveChild;
        /// <summary>
        /// Last ends the vertical tree connector at mid-height so the final sub-item draws a corner
        /// instead of a line running on.
        /// </summary>
        public bool Last;

        public NavButton()
        {
            SetStyle(ControlStyles.UserPaint | ControlStyles.ResizeRedraw | ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer, true);
            UseMnemonic = false;
            FlatStyle = FlatStyle.Flat;
            Cursor = Cursors.Hand;
            // Sidebar buttons are skipped by Tab navigation and show a hand cursor.
            TabStop = false;
        }
        protected override void OnMouseEnter(EventArgs e) { _hover = true; Invalidate(); base.OnMouseEnter(e); }
        protected override void OnMouseLeave(EventArgs e) { _hover = false; Invalidate(); base.OnMouseLeave(e); }

        protected override void OnPaint(PaintEventArgs e)
        {
            Graphics g = e.Graphics;
            bool classic = Skin.Classic;
            g.Clear(classic ? Skin.CSide : Gfx.Navy);
            g.SmoothingMode = SmoothingMode.AntiAlias;   // crisp pills, icons and hierarchy connectors
            Rectangle r = new Rectangle(0, 0, Width, Height);
            int rad = Ui.S(classic ? 4 : 10);
            // A header whose active screen sits among its children; while collapsed (not Expanded)
            // it keeps a dark fill in the modern skin and full-brightness text so the user can
            // still see where the active screen lives.
            bool headerOfActive = IsHeader && HasActiveChild;
            // Indented sub-items shift their plate right by Ui.S(38) to leave room for the
            // connectors, except when the sidebar is collapsed.
            if (Indent && !Collapsed) r = new Rectangle(Ui.S(38), 0, Width - Ui.S(38), Height);

            if (classic)
            {
                // Sub-items keep almost full height (1 px inset); other buttons are inset by
                // Ui.S(2) at top and bottom.
                Rectangle gr = Indent && !Collapsed ? new Rectangle(r.X, r.Y + 1, r.Width, r.Height - 2)
                                                    : new Rectangle(r.X, r.Y + Ui.S(2), r.Width, r.Height - Ui.S(4));
                if (Active) Skin.GlossBlue(g, gr, rad);
                else if (_hover) Skin.GlossGold(g, gr, rad);
                else if (!Indent || Collapsed) Skin.GlossWhite(g, gr, rad);
                // An idle sub-item draws neither plate nor border, so only its caption and
                // connector show.
                if (Indent && !Collapsed && !Active && !_hover) { /* tree sub-item idle: transparent, no plate */ }
                else Gfx.DrawRound(g, gr, rad, Active ? Skin.CAccentDark : _hover ? Color.FromArgb(227, 180, 72) : Color.FromArgb(169, 191, 226));
            }
            else if (Active)
                Gfx.FillRound(g, r, rad, Gfx.Pill1, Gfx.Pill2);
            else if (_hover)
                Gfx.FillRound(g, r, rad, Gfx.Navy2);
            else if (headerOfActive && !Expanded)
                Gfx.FillRound(g, r, rad, Color.FromArgb(24, 36, 104));

            Color fg = Active ? Color.White : Indent ? (_hover ? Color.White : Color.FromArgb(190, 199, 235))
                                                     : Color.FromArgb(_hover || Expanded || headerOfActive ? 255 : 232, 236, 252);
            Color ic = Active ? Color.White : Indent ? Color.FromArgb(150, 162, 215) : Color.FromArgb(205, 214, 250);
            // The classic skin replaces the computed colours with the skin's text and icon
            // colours, keeping white only on the active button.
            if (classic) { fg = Active ? Color.White : Skin.CNavText; ic = Active ? Color.White : Skin.CNavIcon; }

            // Collapsed mode draws just the icon centred in the button, smaller for sub-items,
            // with no caption, connector or chevron.
            if (Collapsed)
            {
                if (Indent) Icons.Draw(g, Glyph, Fallback, r, ic, 11f);
                else Icons.Draw(g, Glyph, Fallback, r, ic, 13f);
                return;
            }
            int tx;
            if (Indent)
            {
                // a tree hanging off its parent module
                int lx = Ui.S(26), cy = Height / 2;
                using (Pen p = new Pen(classic ? Color.FromArgb(127, 151, 192) : Color.FromArgb(78, 92, 160)) { DashStyle = classic ? DashStyle.Dash : DashStyle.Solid })
                {
                    // Antialiasing is switched off so the one-pixel connectors stay sharp, then
                    // restored for the caption and chevron.
                    g.SmoothingMode = SmoothingMode.None;
                    g.DrawLine(p, lx, 0, lx, Last ? cy : Height);
                    g.DrawLine(p, lx, cy, lx + Ui.S(12), cy);
                    g.SmoothingMode = SmoothingMode.AntiAlias;
                }
                tx = Ui.S(46);
            }
            else
            {
                tx = Ui.S(14);
                Icons.Draw(g, Glyph, Fallback, new Rectangle(tx, 0, Ui.S(24), Height), ic, 13f);
                tx += Ui.S(40);
            }
            // The caption stops Ui.S(26) short of the right edge to leave room for the header
            // chevron, and ellipsis handles longer text.
            TextRenderer.DrawText(g, Caption, Font, new Rectangle(tx, 0, Width - tx - Ui.S(26), Height), fg,
                TextFormatFlags.EndEllipsis | TextFormatFlags.NoPrefix | TextFormatFlags.SingleLine | TextFormatFlags.VerticalCenter);
            if (IsHeader)   // level-1 containers show a chevron over their sub-screens
                Icons.Draw(g, Expanded ? "\uE70D" : "\uE76C", Expanded ? "v" : ">",
                    new Rectangle(Width - Ui.S(28), 0, Ui.S(18), Height), classic ? Skin.CNavIcon : Color.FromArgb(170, 180, 225), 8f);
        }
    }

    /// <summary>Label that forces a single line and ellipsis; it never wraps into an overlapping second line.</summary>
    public class OneLineLabel : Label
    {
        public OneLineLabel() { }
        protected override void OnPaint(PaintEventArgs e)
        {
            TextFormatFlags f = TextFormatFlags.EndEllipsis | TextFormatFlags.NoPrefix |
                                TextFormatFlags.SingleLine | TextFormatFlags.VerticalCenter;
            // Any right alignment draws right-aligned; left and centre alignments all draw from
            // the left edge.
            if (TextAlign == ContentAlignment.MiddleRight || TextAlign == ContentAlignment.TopRight || TextAlign == ContentAlignment.BottomRight)
                f |= TextFormatFlags.Right;
            // Text is laid out inside the Padding, so padding narrows the width available before
            // the ellipsis starts.
            Rectangle rr = new Rectangle(Padding.Left, Padding.Top, Width - Padding.Horizontal, Height - Padding.Vertical);
            TextRenderer.DrawText(e.Graphics, Text, Font, rr, ForeColor, f);
        }
    }

    /// <summary>Panel with a diagonal gradient background and a soft light glow — flat, without shadow.
    /// Radius > 0 paints the background itself so the rounded corners stay transparent over the backdrop.</summary>
    public class GradientPanel : Panel
    {
        public Color A = Gfx.Navy;
        public Color B = Gfx.Violet;
        public float Angle = 20f;
        public int Radius;
        public GradientPanel() { SetStyle(ControlStyles.UserPaint | ControlStyles.ResizeRedraw | ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer, true); }

        protected override void OnPaintBackground(PaintEventArgs e)
        {
            Graphics g = e.Graphics;
            // Rounded mode clears to the backdrop first so the cut-off corners show the parent
            // colour.
            if (Radius > 0) g.Clear(Gfx.BackOf(this));
            Rectangle r = new Rectangle(0, 0, Width, Height);
            // A zero-sized panel returns early, because LinearGradientBrush throws for a rectangle
            // with zero width or height.
            if (r.Width <= 0 || r.Height <= 0) return;
            if (Radius > 0) Gfx.FillRound(g, r, Radius, A, B, Angle);
            else using (LinearGradientBrush br = new LinearGradientBrush(r, A, B, Angle)) g.FillRectangle(br, r);
            g.SmoothingMode = SmoothingMode.AntiAlias;
            using (SolidBrush glow = new SolidBrush(Color.FromArgb(18, 255, 255, 255)))
            {
                // Two faint white circles. With Height 200 and Ui.S(120) below that, d = 400: the
                // first circle spans x = Width - 200 to Width + 200 and starts at y = -133. The
                // second is 200 across and starts at (Width - 133, Height - 100).
                int d = Math.Max(Height, Ui.S(120)) * 2;
                g.FillEllipse(glow, Width - d / 2, -d / 3, d, d);
                g.FillEllipse(glow, Width - d / 3, Height - d / 4, d / 2, d / 2);
            }
        }
    }
}

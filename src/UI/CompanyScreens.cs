/*
 * Draws the company cards on the start screen and runs the dialog that creates a new company. Each
 * CompanyTile paints everything itself in OnPaint from its CompanyInfo. The owner sets Selected,
 * and the tile's own mouse handlers track hover. NewCompanyDialog builds its rows, lists fiscal
 * years around the current Nepali year, and creates the company in its save handler. On success it
 * leaves CreatedFolder and NewName for the caller to read after the dialog closes.
 */
using System;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using Zenretra.Core;

namespace Zenretra.UI
{
    /// <summary>A company card with a coloured initials icon, status lines and hover/selection outline.</summary>
    public class CompanyTile : DoubleBufferedPanel
    {
        /// <summary>
        /// Pairs of gradient start and end colours for the icon; a tile chooses one pair by hashing
        /// the company name.
        /// </summary>
        private static readonly Color[][] Pal = new Color[][]
        {
            new Color[]{Color.FromArgb(37, 99, 235), Color.FromArgb(124, 58, 237)},
            new Color[]{Color.FromArgb(16, 185, 129), Color.FromArgb(6, 182, 212)},
            new Color[]{Color.FromArgb(245, 158, 11), Color.FromArgb(239, 68, 68)},
            new Color[]{Color.FromArgb(236, 72, 153), Color.FromArgb(168, 85, 247)},
            new Color[]{Color.FromArgb(14, 165, 233), Color.FromArgb(37, 99, 235)}
        };

        public readonly CompanyInfo Info;
        /// <summary>
        /// Set by the owner and read only in OnPaint, so a change shows at the next repaint;
        /// setting it does not repaint the tile.
        /// </summary>
        public bool Selected;
        /// <summary>
        /// Each mouse enter or leave flips this and invalidates, so the hover outline appears and
        /// disappears at once.
        /// </summary>
        private bool _hover;
        private readonly Color[] _iconColors;

        public CompanyTile(CompanyInfo c, int index)
        {
            Info = c;
            // A null name hashes as empty, so every company gets a pair, and the same name gets
            // the same pair within a run.
            _iconColors = Pal[Math.Abs((c.Name ?? string.Empty).GetHashCode()) % Pal.Length];
            Size = new Size(Ui.S(320), Ui.S(112));
            Margin = new Padding(0, 0, Ui.S(12), Ui.S(12));
            BackColor = Ui.Bg;
            Cursor = Cursors.Hand;
            MouseEnter += delegate(object s, EventArgs e) { _hover = true; Invalidate(); };
            MouseLeave += delegate(object s, EventArgs e) { _hover = false; Invalidate(); };
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            Graphics g = e.Graphics;
            Rectangle full = new Rectangle(0, 0, Width, Height);
            // The outline is drawn after the card background so it sits on top; Selected wins over
            // hover, and a tile with neither gets no outline.
            Gfx.Card(g, full, Ui.S(14), Selected ? Color.FromArgb(245, 247, 255) : Color.White);
            if (Selected)
            {
                Gfx.DrawRound(g, new Rectangle(1, 1, Width - 2, Height - 3), Ui.S(14), Gfx.Blue, 2f);
            }
            else if (_hover)
            {
                Gfx.DrawRound(g, new Rectangle(1, 1, Width - 2, Height - 3), Ui.S(14), Color.FromArgb(165, 180, 252), 1.5f);
            }

            int iconSize = Ui.S(54);
            Rectangle icon = new Rectangle(Ui.S(16), Ui.S(18), iconSize, iconSize);
            // A missing folder or an unreadable database greys out the icon and turns the first
            // status line red.
            bool bad = Info.Missing || Info.Damaged;
            Gfx.FillRound(g, icon, Ui.S(14),
                bad ? Color.FromArgb(148, 163, 184) : _iconColors[0],
                bad ? Color.FromArgb(100, 116, 139) : _iconColors[1], 45f);
            using (Font f = Ui.F(15f, FontStyle.Bold))
            {
                TextRenderer.DrawText(g, Info.Initials, f, icon, Color.White,
                    TextFormatFlags.HorizontalCenter | TextFormatFlags.NoPrefix | TextFormatFlags.VerticalCenter);
            }

            int x = icon.Right + Ui.S(14);
            int tw = Width - x - Ui.S(12);
            using (Font name = Ui.F(11f, FontStyle.Bold))
            {
                TextRenderer.DrawText(g, Info.Name ?? string.Empty, name, new Rectangle(x, Ui.S(16), tw, Ui.S(22)),
                    Ui.Text, TextFormatFlags.EndEllipsis | TextFormatFlags.NoPrefix);
            }

            using (Font small = Ui.F(8.5f, FontStyle.Regular))
            {
                // Missing takes precedence over Damaged. Otherwise PAN 123456789 with FY 2080/81
                // gives "PAN 123456789   FY 2080/81", a blank PAN gives just "FY 2080/81", and
                // both blank leave the line empty.
                string sub = bad
                    ? (Info.Missing ? "Folder not found" : "Database cannot be read")
                    : ((Info.Pan ?? string.Empty) != string.Empty ? "PAN " + Info.Pan + "   " : string.Empty)
                      + ((Info.CurrentFy ?? string.Empty) != string.Empty ? "FY " + Info.CurrentFy : string.Empty);
                TextRenderer.DrawText(g, sub, small, new Rectangle(x, Ui.S(40), tw, Ui.S(18)),
                    bad ? Ui.Danger : Ui.Muted, TextFormatFlags.EndEllipsis | TextFormatFlags.NoPrefix);
                TextRenderer.DrawText(g, Info.Address ?? string.Empty, small, new Rectangle(x, Ui.S(58), tw, Ui.S(18)),
                    Ui.Muted, TextFormatFlags.EndEllipsis | TextFormatFlags.NoPrefix);
                string status = Info.LastOpened.HasValue
                    ? "Last opened " + Info.LastOpened.Value.ToString("yyyy-MM-dd HH:mm")
                    : "Not opened yet";
                TextRenderer.DrawText(g, status, small, new Rectangle(x, Ui.S(80), tw, Ui.S(18)),
                    Color.FromArgb(148, 163, 184), TextFormatFlags.EndEllipsis | TextFormatFlags.NoPrefix);
            }
        }
    }

    /// <summary>Create-a-new-company dialog.</summary>
    public class NewCompanyDialog : FormDialog
    {
        /// <summary>
        /// Filled only when CompanyService.Create returns inside the save handler, so it stays null
        /// if the dialog is cancelled or creation throws.
        /// </summary>
        public string CreatedFolder;
        public string NewName;

        public NewCompanyDialog() : base("New Company", 560)
        {
            TextBox tbName = Row<TextBox>("Company name *", Ui.Txt(200));
            TextBox tbAddr = Row<TextBox>("Address", Ui.Txt(200));
            TextBox tbPan = Row<TextBox>("PAN / VAT No.", Ui.Txt(200));
            // This only limits the length; unlike the party form, nothing here stops non-digit
            // keys.
            tbPan.MaxLength = 9;
            TextBox tbPhone = Row<TextBox>("Phone", Ui.Txt(200));
            TextBox tbMobile = Row<TextBox>("Mobile", Ui.Txt(200));
            ComboBox cmbFy = Row<ComboBox>("First fiscal year", Ui.Combo(200, false));
            ComboBox cmbReg = Row<ComboBox>("Tax registration *", Ui.Combo(200, false));
            cmbReg.Items.Add("-- choose --");
            cmbReg.Items.Add("VAT registered");
            cmbReg.Items.Add("PAN only (not VAT registered)");
            // Index 0 is a placeholder that the save handler rejects, so the user must pick VAT or
            // PAN only on purpose.
            cmbReg.SelectedIndex = 0;

            int y, m, d;
            NepaliDate.FromAD(DateTime.Today, out y, out m, out d);
            // The fiscal year starts in Nepali month 4. For example, month 3 of 2081 gives curFy
            // 2080, and month 4 of 2081 gives 2081.
            int curFy = m >= 4 ? y : y - 1;
            // The list offers seven years, from five before the current one to one after, and
            // preselects the current year. For ys 2080 the label is "2080/81   (Shrawan 2080 -
            // Ashadh 2081)"; the "00" format makes 2099 read "2099/00".
            for (int ys = curFy - 5; ys <= curFy + 1; ys++)
            {
                cmbFy.Items.Add(new Item(ys, ys + "/" + ((ys + 1) % 100).ToString("00") + "   (Shrawan " + ys + " - Ashadh " + (ys + 1) + ")", null));
                if (ys == curFy)
                {
                    cmbFy.SelectedIndex = cmbFy.Items.Count - 1;
                }
            }

            Note("Tax registration: a PAN-only company has no VAT on its bills; it can later be changed to VAT registered (never back)."
                + "\n\nA separate folder and database is created for this company under:\n" + CompanyService.CompaniesDir
                + "\n\nFirst login: username  admin,  password  admin  (you must change it).");
            OkButton.Text = "Create Company";
            OnSave = delegate()
            {
                return Ui.Try(delegate()
                {
                    // This check comes before Create, so nothing is created until a registration
                    // is chosen.
                    if (cmbReg.SelectedIndex <= 0) { throw new BizException("Choose the tax registration: VAT registered or PAN only."); }
                    Cursor.Current = Cursors.WaitCursor;
                    // Index 2 maps to "PAN" and index 1 to "VAT". The fiscal-year Item's Id
                    // carries the start year.
                    CreatedFolder = CompanyService.Create(tbName.Text, tbAddr.Text, tbPan.Text, (int)((Item)cmbFy.SelectedItem).Id,
                        tbPhone.Text, tbMobile.Text, cmbReg.SelectedIndex == 2 ? "PAN" : "VAT");
                    // Set only after Create returns. Create receives the untrimmed text, while the
                    // caller gets the trimmed name.
                    NewName = tbName.Text.Trim();
                });
            };
        }
    }
}

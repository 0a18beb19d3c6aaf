/*
 * Company picker shown before login: it loads the registered companies from CompanyService into
 * _all, draws one CompanyTile per entry matching the search box, and tracks one selected tile in
 * _sel. Open, double-click or Enter puts the chosen folder into Selected and closes with OK; Exit
 * or Escape closes with Cancel. New, Add Existing, Remove and Change Data Folder each call
 * CompanyService, AppConfig or License and then Reload, which rebuilds the tiles and the license
 * strip. Remove and the data-folder change must first pass AdminCheck.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using Zenretra.Core;

namespace Zenretra.UI
{
    // Login-time company picker: branded sidebar, a header row and a scrolling list of company
    // cards. Resizable; clicking a card selects it, Open / double-click / Enter opens it.
    public class CompanyForm : Form
    {
        FlowLayoutPanel _list;
        TextBox _search;
        Label _count;
        Label _empty;
        Panel _licBar;
        /// <summary>
        /// The tile drawn as selected; reset to null whenever the tiles are rebuilt.
        /// </summary>
        CompanyTile _sel;
        /// <summary>
        /// Full folder path of the company to open; set only just before the form closes with OK.
        /// </summary>
        public string Selected;

        [DllImport("user32.dll", CharSet = CharSet.Unicode)]
        static extern IntPtr SendMessage(IntPtr h, int msg, IntPtr w, string l);

        /// <summary>
        /// Unfiltered list from the last Reload; Fill filters it into tiles without rereading the
        /// service.
        /// </summary>
        List<CompanyInfo> _all = new List<CompanyInfo>();

        public CompanyForm()
        {
            Text = "BRANOLIO - Select Company";
            Font = Ui.Body;
            BackColor = Ui.Bg;
            FormBorderStyle = FormBorderStyle.Sizable;
            MaximizeBox = true;
            MinimizeBox = true;
            StartPosition = FormStartPosition.CenterScreen;
            ClientSize = new Size(Ui.S(1080), Ui.S(660));
            MinimumSize = new Size(Ui.S(900), Ui.S(560));
            // Lets the form's KeyDown handler see Enter, Escape, arrows and Ctrl+N before the
            // focused control does.
            KeyPreview = true;

            // Branded sidebar with logo, tagline and feature bullets.
            GradientPanel brand = new GradientPanel { Dock = DockStyle.Left, Width = Ui.S(320), A = Gfx.Navy, B = Gfx.Navy2, Angle = 70 };
            // The sidebar is fully painted rather than built from child controls, so after a
            // data-folder change it needs an Invalidate to update the data path line at its foot.
            brand.Paint += delegate(object s, PaintEventArgs e)
            {
                Graphics g = e.Graphics;
                g.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias;
                Gfx.Mountains(g, new Rectangle(0, brand.Height - Ui.S(170), brand.Width, Ui.S(170)));
                // Icon, wordmark (or text brand name) and tagline.
                if (Gfx.Logo("icon") != null) Gfx.DrawLogo(g, "icon", new Rectangle(Ui.S(36), Ui.S(54), Ui.S(72), Ui.S(72)));
                // Falls back to the brand name drawn as text when no wordmark image is available.
                if (Gfx.Logo("wordmark_white") != null)
                    Gfx.DrawLogo(g, "wordmark_white", new Rectangle(Ui.S(38), Ui.S(140), Ui.S(220), Ui.S(32)));
                else
                    using (Font brandFont = Ui.F(24f, FontStyle.Bold))
                        TextRenderer.DrawText(g, "BRANOLIO", brandFont, new Point(Ui.S(34), Ui.S(136)), Color.White);
                using (Font taglineFont = Ui.F(10.5f, FontStyle.Regular))
                    TextRenderer.DrawText(g, "Smarter Business. Brighter Future.\nAccounting, billing and inventory for Nepal.", taglineFont,
                        new Rectangle(Ui.S(38), Ui.S(186), Ui.S(268), Ui.S(60)), Color.FromArgb(199, 210, 254),
                        TextFormatFlags.NoPrefix | TextFormatFlags.WordBreak);
                string[] feats = { "Many companies, one app", "Each company in its own database", "Double entry & Nepali calendar", "Works fully offline" };
                for (int i = 0; i < feats.Length; i++)
                {
                    int fy = Ui.S(256) + i * Ui.S(30);
                    Icons.Draw(g, "\uE73E", "-", new Rectangle(Ui.S(38), fy, Ui.S(18), Ui.S(22)), Gfx.Cyan, 10);
                    using (Font f = Ui.F(9.5f, FontStyle.Regular)) TextRenderer.DrawText(g, feats[i], f, new Point(Ui.S(62), fy + Ui.S(2)), Color.White, TextFormatFlags.NoPrefix);
                }
                using (Font fv = Ui.F(8.5f, FontStyle.Regular))
                {
                    TextRenderer.DrawText(g, "Version " + AppConfig.AppVersion, fv, new Point(Ui.S(38), brand.Height - Ui.S(64)), Color.FromArgb(165, 180, 252));
                    // PathEllipsis shortens a long data folder in the middle so both ends of the
                    // path stay visible.
                    TextRenderer.DrawText(g, "Data: " + AppConfig.DataFolder, fv,
                        new Rectangle(Ui.S(38), brand.Height - Ui.S(44), brand.Width - Ui.S(50), Ui.S(32)),
                        Color.FromArgb(129, 140, 248), TextFormatFlags.NoPrefix | TextFormatFlags.PathEllipsis | TextFormatFlags.WordBreak);
                }
            };

            Panel right = new Panel { Dock = DockStyle.Fill, Padding = new Padding(Ui.S(32), Ui.S(26), Ui.S(32), Ui.S(20)), BackColor = Ui.Bg };

            Panel hdr = new Panel { Dock = DockStyle.Top, Height = Ui.S(70), BackColor = Ui.Bg };
            hdr.Controls.Add(new Label { Text = "Select a company", Font = Ui.F(19f, FontStyle.Bold), ForeColor = Ui.Text, AutoSize = true, Location = new Point(0, 0) });
            _count = new Label { Text = string.Empty, Font = Ui.F(9.5f, FontStyle.Regular), ForeColor = Ui.Muted, AutoSize = true, Location = new Point(Ui.S(2), Ui.S(40)) };
            hdr.Controls.Add(_count);

            FlowLayoutPanel bar = new FlowLayoutPanel { Dock = DockStyle.Top, AutoSize = true, WrapContents = false, BackColor = Ui.Bg, Padding = new Padding(0, 0, 0, Ui.S(10)) };
            _search = Ui.Txt(170);
            _search.Font = Ui.F(11f, FontStyle.Regular);
            _search.Margin = new Padding(Ui.S(3), Ui.S(6), Ui.S(8), Ui.S(3));
            SetCue(_search, "Search company...");
            _search.TextChanged += delegate { Fill(); };
            bar.Controls.Add(_search);
            bar.Controls.Add(Ui.IconBtn("\uE8A7", "Open", Ui.BtnKind.Primary, delegate { OpenSelected(); }));
            bar.Controls.Add(Ui.IconBtn("\uE710", "New Company", Ui.BtnKind.Success, delegate { NewCompany(); }));
            bar.Controls.Add(Ui.IconBtn("\uE8B7", "Add Existing", Ui.BtnKind.Secondary, delegate { AddExisting(); }));
            bar.Controls.Add(Ui.IconBtn("\uE74D", "Remove", Ui.BtnKind.Danger, delegate { RemoveSelected(); }));

            _list = new FlowLayoutPanel { Dock = DockStyle.Fill, AutoScroll = true, BackColor = Ui.Bg, Padding = new Padding(0, Ui.S(4), 0, 0) };
            // Tile widths depend on the list width, so every resize recomputes them.
            _list.Resize += delegate { SizeTiles(); };
            _empty = new Label
            {
                Dock = DockStyle.Fill,
                TextAlign = ContentAlignment.MiddleCenter,
                ForeColor = Ui.Muted,
                Font = Ui.F(11f, FontStyle.Regular),
                Visible = false,
                Text = "No company yet.\n\nClick  'New Company'  to create your first company,\nor  'Add Existing'  to open a BRANOLIO company folder."
            };

            // License status strip (cream warning / red read-only), kept just above the action row.
            _licBar = new Panel { Dock = DockStyle.Bottom, Height = Ui.S(56), BackColor = Ui.Bg, Visible = false };
            // Red fill and a READ-ONLY prefix in read-only mode; otherwise an amber fill with the
            // state text's first letter capitalised. The text area stops 230 short of the right
            // edge to leave room for the key button.
            _licBar.Paint += delegate(object s, PaintEventArgs e)
            {
                Graphics g = e.Graphics;
                Rectangle rr = new Rectangle(0, Ui.S(8), _licBar.Width, _licBar.Height - Ui.S(8));
                bool ro = License.ReadOnly;
                Gfx.FillRound(g, rr, Ui.S(10),
                    ro ? Color.FromArgb(254, 226, 226) : Color.FromArgb(254, 243, 199),
                    null, 0f);
                Icons.Draw(g, ro ? "\uE72E" : "\uE7BA", "!",
                    new Rectangle(Ui.S(12), rr.Y, Ui.S(24), rr.Height), ro ? Ui.Danger : Ui.WarnColor, 12);
                string st = License.StateText();
                TextRenderer.DrawText(g, (ro ? "READ-ONLY: " : Char.ToUpper(st[0]) + string.Empty) + (ro ? st : st.Substring(1)),
                    Ui.F(9f, FontStyle.Regular),
                    new Rectangle(Ui.S(44), rr.Y, rr.Width - Ui.S(230), rr.Height),
                    ro ? Color.FromArgb(153, 27, 27) : Color.FromArgb(146, 64, 14),
                    TextFormatFlags.EndEllipsis | TextFormatFlags.NoPrefix | TextFormatFlags.VerticalCenter);
            };
            Button keyBtn = Ui.IconBtn("\uE192", "Enter Product Key", Ui.BtnKind.Primary, delegate { EnterKey(); });
            keyBtn.Anchor = AnchorStyles.Top | AnchorStyles.Right;
            _licBar.Controls.Add(keyBtn);
            // Keeps the key button 10 from the right edge and centred vertically in the part of
            // the strip below its 8 top gap.
            _licBar.Resize += delegate
            {
                keyBtn.Location = new Point(_licBar.Width - keyBtn.Width - Ui.S(10),
                    Ui.S(8) + (_licBar.Height - Ui.S(8) - keyBtn.Height) / 2);
            };

            // Bottom action row: Exit and Change Data Folder.
            FlowLayoutPanel actions = new FlowLayoutPanel
            {
                Dock = DockStyle.Bottom,
                FlowDirection = FlowDirection.RightToLeft,
                AutoSize = true,
                BackColor = Ui.Bg,
                Padding = new Padding(0, Ui.S(8), 0, 0)
            };
            actions.Controls.Add(Ui.Btn("Exit", Ui.BtnKind.Secondary,
                delegate { DialogResult = DialogResult.Cancel; Close(); }, 0));
            actions.Controls.Add(Ui.IconBtn("\uE8B7", "Change Data Folder...", Ui.BtnKind.Secondary, delegate { ChangeRoot(); }));

            // Docked controls lay out in reverse order of adding: actions takes the bottom edge
            // first, the license strip sits above it, the header tops the search bar, and the list
            // or empty label fills the rest. The sidebar is added to the form last so it claims
            // the left edge before the right panel fills.
            right.Controls.Add(_list);
            right.Controls.Add(_empty);
            right.Controls.Add(bar);
            right.Controls.Add(hdr);
            right.Controls.Add(_licBar);
            right.Controls.Add(actions);

            Controls.Add(right);
            Controls.Add(brand);

            KeyDown += delegate(object s, KeyEventArgs e)
            {
                // Enter is left to a focused button so its own click runs; elsewhere it opens the
                // selection and is suppressed so no control also acts on it.
                if (e.KeyCode == Keys.Return && !(ActiveControl is Button))
                { e.Handled = true; e.SuppressKeyPress = true; OpenSelected(); }
                else if (e.KeyCode == Keys.Escape) { DialogResult = DialogResult.Cancel; Close(); }
                else if (e.KeyCode == Keys.Down || e.KeyCode == Keys.Right) { Step(1); e.Handled = true; }
                else if (e.KeyCode == Keys.Up || e.KeyCode == Keys.Left) { Step(-1); e.Handled = true; }
                else if (e.KeyCode == Keys.N && e.Control) { NewCompany(); e.Handled = true; }
            };
            // The list is loaded on Shown rather than in the constructor, so a read error is
            // reported with the form already on screen.
            Shown += delegate { Reload(); _search.Focus(); };
        }

        static void SetCue(TextBox t, string cue)
        {
            // The message needs a window handle, so it is sent on HandleCreated, which also
            // repeats it if the handle is recreated; any failure is ignored and the box simply has
            // no cue.
            t.HandleCreated += delegate { try { SendMessage(t.Handle, 0x1501, (IntPtr)1, cue); } catch { } };
        }

        void Reload(string select = null)
        {
            // A tile to select must not be hidden by the search text.
            if (select != null) _search.Text = string.Empty;
            // A failing read leaves an empty list and shows the error, so the form still opens
            // with the empty-state message.
            try { _all = CompanyService.List(); }
            catch (Exception ex) { _all = new List<CompanyInfo>(); Ui.Error("Could not read the company list:\n" + ex.Message); }
            Fill(select);
            // The strip shows only in read-only or warning state and is repainted because its text
            // is read from License at paint time.
            _licBar.Visible = License.ReadOnly || License.Warn;
            _licBar.Invalidate();
        }

        void Fill(string select = null)
        {
            string q = _search.Text.Trim().ToLowerInvariant();
            _list.SuspendLayout();
            // Controls.Clear does not dispose, so tiles are disposed first; going backwards keeps
            // the indexes valid as each disposed tile leaves the collection.
            for (int i = _list.Controls.Count - 1; i >= 0; i--) _list.Controls[i].Dispose();
            _list.Controls.Clear();
            _sel = null;
            int shown = 0;
            foreach (CompanyInfo ci in _all)
            {
                // Name matching ignores case, while the Pan value is compared as stored against
                // the lowered query; an empty query shows every company.
                if (q != string.Empty && !(ci.Name ?? string.Empty).ToLowerInvariant().Contains(q) && !(ci.Pan ?? string.Empty).Contains(q)) continue;
                CompanyTile t = new CompanyTile(ci, shown++);
                t.Click += delegate { Select(t); };
                t.DoubleClick += delegate { Select(t); OpenSelected(); };
                _list.Controls.Add(t);
                // With a folder to select, the tile whose folder equals its full path, ignoring
                // case, is selected; without one, the first tile is. If nothing matched, the first
                // tile is selected after the loop.
                if (select != null ? string.Equals(ci.Folder, Path.GetFullPath(select), StringComparison.OrdinalIgnoreCase)
                                   : _sel == null) Select(t);
            }
            if (_sel == null && _list.Controls.Count > 0) Select((CompanyTile)_list.Controls[0]);
            _list.ResumeLayout();
            SizeTiles();   // re-sizes tiles to the real list width
            // Both texts use the whole list, not the filtered tiles, so a search with no hits
            // shows an empty list area rather than the empty-state message.
            _count.Text = _all.Count == 0 ? "Create your first company to get started." :
                (_all.Count + " compan" + (_all.Count == 1 ? "y" : "ies") + "  -  double-click or press Enter to open");
            _empty.Visible = _all.Count == 0;
            _list.Visible = _all.Count > 0;
        }

        // Fits as many cards per row as the inner width allows (scrollbar width reserved).
        void SizeTiles()
        {
            // When the scrollbar is hidden its width is still subtracted, so tiles keep fitting
            // once it appears. Example with 1000 available: 1000 / 330 gives 3 columns, each 333 -
            // 12 = 321 wide; below 330 one column takes the width.
            int avail = _list.ClientSize.Width - Ui.S(4) - (_list.VerticalScroll.Visible ? 0 : SystemInformation.VerticalScrollBarWidth);
            int cols = Math.Max(1, avail / Ui.S(330));
            int w = avail / cols - Ui.S(12);
            foreach (Control c in _list.Controls) c.Width = w;
        }

        void Select(CompanyTile t)
        {
            if (_sel != null) { _sel.Selected = false; _sel.Invalidate(); }
            _sel = t;
            if (t != null) { t.Selected = true; t.Invalidate(); _list.ScrollControlIntoView(t); }
        }

        void Step(int d)
        {
            if (_list.Controls.Count == 0) return;
            // With nothing selected the first tile is taken whatever the direction; otherwise the
            // index moves by d and is clamped, so there is no wrap-around: from the last of 3
            // tiles, Step(1) stays on index 2.
            int i = _sel == null ? 0 : _list.Controls.IndexOf(_sel) + d;
            i = Math.Max(0, Math.Min(_list.Controls.Count - 1, i));
            Select((CompanyTile)_list.Controls[i]);
        }

        void OpenSelected()
        {
            if (_sel == null) { Ui.Warn("Please select a company first."); return; }
            CompanyInfo c = _sel.Info;
            // A missing folder can be relocated: the new folder is registered and replaces the old
            // entry inside one Ui.Try, and opening stops if either call throws.
            if (c.Missing)
            {
                if (!Ui.Confirm("The folder of '" + c.Name + "' was not found:\n" + c.Folder
                    + "\n\nThe drive may be disconnected or the folder moved.\nLocate the folder now?")) return;
                using (var dlg = new FolderBrowserDialog { Description = "Select the company folder (it contains Database\\branolio.db)" })
                {
                    if (dlg.ShowDialog(this) != DialogResult.OK) return;
                    if (!Ui.Try(delegate
                        {
                            CompanyService.Register(dlg.SelectedPath);
                            CompanyService.ReplaceFolder(c.Folder, dlg.SelectedPath);
                        })) return;
                    Selected = Path.GetFullPath(dlg.SelectedPath);
                }
            }
            else
                Selected = c.Folder;
            // Setting DialogResult before Close is what tells the caller to read Selected.
            DialogResult = DialogResult.OK;
            Close();
        }

        void NewCompany()
        {
            // Read-only mode blocks creation before the dialog opens.
            if (License.ReadOnly)
            {
                Ui.Warn("A new company cannot be created in read-only mode.\n" + License.StateText() + "\n\nPlease enter a product key first.");
                return;
            }
            using (var dlg = new NewCompanyDialog())
            {
                if (dlg.ShowDialog(this) == DialogResult.OK)
                {
                    // Reloading with the created folder selects its tile, so OpenSelected opens
                    // the new company straight away.
                    Reload(dlg.CreatedFolder);
                    Ui.Info("Company '" + dlg.NewName + "' created.\n\nLog in with username  admin  and password  admin  - you will be asked to set a new password.");
                    OpenSelected();
                }
            }
        }

        void AddExisting()
        {
            using (var dlg = new FolderBrowserDialog { Description = "Select an existing BRANOLIO company folder (it contains Database\\branolio.db)" })
            {
                if (dlg.ShowDialog(this) != DialogResult.OK) return;
                // The list reloads with the added folder selected only when Register succeeds.
                if (Ui.Try(delegate { CompanyService.Register(dlg.SelectedPath); }))
                    Reload(dlg.SelectedPath);
            }
        }

        void RemoveSelected()
        {
            if (_sel == null) return;
            // Missing or damaged companies skip the admin check, matching AdminCheck, which leaves
            // them out; any other needs an Admin login of that same company.
            if (!_sel.Info.Missing && !_sel.Info.Damaged && !AdminCheck("Remove '" + _sel.Info.Name + "' from the company list.", _sel.Info)) return;
            if (!Ui.Confirm("Remove '" + _sel.Info.Name + "' from the company list?\n\nOnly the list entry is removed. The company folder and all its data stay on disk:\n"
                + _sel.Info.Folder + "\n\nYou can bring it back with 'Add Existing'.")) return;
            if (Ui.Try(delegate { CompanyService.Unregister(_sel.Info.Folder); }))
                Reload();
        }

        // Admin (Owner) username+password check for critical actions. True when it matches,
        // or when there is no company to check against.
        bool AdminCheck(string why, CompanyInfo only = null)
        {
            List<CompanyInfo> choices = new List<CompanyInfo>();
            foreach (CompanyInfo ci in _all)
                if (!ci.Missing && !ci.Damaged && (only == null || ci == only)) choices.Add(ci);
            // With no readable company to verify against, the check passes without asking.
            if (choices.Count == 0) return true;
            using (var dlg = new FormDialog("Main user login required", 520))
            {
                dlg.Note(why + "\nOnly the Admin (Owner) can do this. Enter an Admin login of the company.");
                ComboBox co = dlg.Row("Company", Ui.Combo(200));
                // Each item's Tag carries the CompanyInfo; its Id of 0 is not used.
                foreach (CompanyInfo c in choices) co.Items.Add(new Item(0, c.Name, c));
                co.SelectedIndex = 0;
                TextBox u = dlg.Row("Admin username", Ui.Txt(200));
                TextBox p = dlg.Row("Password", Ui.Txt(200));
                Ui.Reveal(p);
                dlg.SetOkText("Continue");
                dlg.OnSave = delegate
                {
                    bool ok = false;
                    // ok stays false if VerifyAdmin throws, so a failed check and a wrong login
                    // both make OnSave return false.
                    Ui.Try(delegate { ok = CompanyService.VerifyAdmin(((CompanyInfo)((Item)co.SelectedItem).Tag).Folder, u.Text, p.Text); });
                    if (!ok) Ui.Warn("Invalid Admin (Owner) username or password.");
                    return ok;
                };
                return dlg.ShowDialog(this) == DialogResult.OK;
            }
        }

        void ChangeRoot()
        {
            // Passing no company lets an Admin of any readable company approve the change.
            if (!AdminCheck("Change the data (server) folder for all companies.")) return;
            using (DataFolderForm dlg = new DataFolderForm("Choose the folder where BRANOLIO keeps all companies."))
            {
                if (dlg.ShowDialog(this) != DialogResult.OK) return;
                AppConfig.DataFolder = dlg.SelectedFolder;
                // License state is reloaded for the new folder with errors ignored, then the list
                // reloads and the whole form, sidebar data path included, repaints.
                try { License.Load(); } catch { }
                Reload();
                Invalidate(true);
            }
        }

        // Enter (or paste) a product key and activate it.
        void EnterKey()
        {
            using (var dlg = new FormDialog("Enter Product Key", 520))
            {
                TextBox key = dlg.Row("Product key", Ui.Txt(200));
                key.CharacterCasing = CharacterCasing.Upper;
                dlg.Note("Format KSAN-XXXXX-XXXXX-XXXXX (keys starting SNVA- also work). Each key gives 365 days. When the internet is available the key is also verified online.");
                dlg.SetOkText("Activate");
                dlg.OnSave = delegate { return LicenseUi.ActivateKey(dlg, key.Text); };
                dlg.ShowDialog(this);
            }
            // Reloads whatever the dialog result, keeping the current company selected, so the
            // license strip reflects any activation.
            Reload(_sel != null ? _sel.Info.Folder : null);
        }
    }
}

/*
 * Shared building blocks for every screen: DPI scaling, theme colours, factory methods for styled
 * buttons, inputs, grids and card panels, message boxes, number parsing and formatting, an admin
 * check, and report export and print actions. Init must run before controls are built, because
 * every size passes through S and reads Scale at creation time. Colour properties read
 * Skin.Classic on each access, but controls copy the colour when they are created, so a later
 * theme switch only reaches new controls. Export, print and letter actions all run inside Try, so
 * a failure shows a message box instead of escaping into the UI event loop.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using Zenretra.Core;
using Zenretra.Reports;

namespace Zenretra.UI
{
    public static class Ui
    {
        [DllImport("user32.dll", EntryPoint = "SendMessage")]
        private static extern IntPtr SendMessage(IntPtr hWnd, int msg, IntPtr wParam, IntPtr lParam);

        /// <summary>
        /// Ratio of screen DPI to 96; every S() call multiplies by it, and it stays 1 until Init
        /// runs.
        /// </summary>
        public static float Scale = 1f;
        public static void Init()
        {
            // Reads the desktop DPI once; for example, 120 DPI gives 1.25, and anything below 96
            // is clamped to 1 so sizes never shrink.
            using (var g = Graphics.FromHwnd(IntPtr.Zero)) { Scale = Math.Max(1f, g.DpiX / 96f); }
        }
        // Scale a pixel value for the current DPI (100/150/200% displays).
        public static int S(int px) { return (int)Math.Round(px * Scale); }

        /// <summary>
        /// Computed on each read so the Classic skin can replace it, unlike the fixed readonly
        /// colours beside it.
        /// </summary>
        public static Color Sidebar { get { return Skin.Classic ? Skin.CSide : Color.FromArgb(12, 22, 74); } }
        public static readonly Color SidebarHover = Color.FromArgb(28, 41, 112);
        public static readonly Color SidebarActive = Color.FromArgb(37, 99, 235);
        public static Color Accent { get { return Skin.Classic ? Skin.CAccent : Color.FromArgb(37, 99, 235); } }
        public static Color AccentDark { get { return Skin.Classic ? Skin.CAccentDark : Color.FromArgb(29, 78, 216); } }
        public static readonly Color Danger = Color.FromArgb(220, 38, 38);
        public static readonly Color Success = Color.FromArgb(22, 163, 74);
        public static readonly Color WarnColor = Color.FromArgb(217, 119, 6);
        public static Color Bg { get { return Skin.Classic ? Skin.CBg : Color.FromArgb(240, 243, 250); } }
        public static readonly Color Card = Color.White;
        public static Color Border { get { return Skin.Classic ? Skin.CBorder : Color.FromArgb(228, 232, 242); } }
        public static Color Text { get { return Skin.Classic ? Skin.CText : Color.FromArgb(17, 24, 56); } }
        public static Color Muted { get { return Skin.Classic ? Skin.CMuted : Color.FromArgb(100, 116, 139); } }

        public static readonly string FontName = "Segoe UI";
        /// <summary>
        /// Sizes are in points, so these shared fonts need no Scale adjustment and can be built
        /// before Init.
        /// </summary>
        public static readonly Font Body = F(10F);
        public static readonly Font Bold = F(10F, FontStyle.Bold);
        // Font in the app's typeface (size in points).
        public static Font F(float size, FontStyle st = FontStyle.Regular) { return new Font(FontName, size, st); }

        public enum BtnKind { Primary, Secondary, Danger, Success }

        public static Button Btn(string text, BtnKind kind = BtnKind.Secondary, EventHandler click = null, int width = 0)
        {
            // AutoSize is on only when no width is given; MinimumSize still keeps at least 84×34
            // design pixels, which is 126×51 at Scale 1.5. Only Secondary buttons use the regular
            // weight.
            var b = new RoundButton { Kind = kind, Text = text, FlatStyle = FlatStyle.Flat,
                Font = kind == BtnKind.Secondary ? Body : Bold, Height = S(34),
                AutoSize = width == 0, MinimumSize = new Size(S(84), S(34)), Cursor = Cursors.Hand,
                Margin = new Padding(S(3)), Padding = new Padding(S(8), 0, S(8), 0), UseVisualStyleBackColor = false };
            if (width > 0) b.Width = S(width);   // `width` is in design pixels; Btn() scales it for DPI
            // Each kind sets its background, text and border colours together; Secondary and any
            // other kind fall to the white default.
            switch (kind)
            {
                case BtnKind.Primary:
                    b.BackColor = Accent; b.ForeColor = Color.White; b.FlatAppearance.BorderColor = AccentDark; break;
                case BtnKind.Danger:
                    b.BackColor = Color.White; b.ForeColor = Danger; b.FlatAppearance.BorderColor = Color.FromArgb(252, 165, 165); break;
                case BtnKind.Success:
                    b.BackColor = Success; b.ForeColor = Color.White; b.FlatAppearance.BorderColor = Success; break;
                default:
                    b.BackColor = Color.White; b.ForeColor = Text; b.FlatAppearance.BorderColor = Color.FromArgb(203, 213, 225); break;
            }
            // The handler is optional, so callers can attach their own Click later.
            if (click != null) b.Click += click;
            return b;
        }

        // Adds a visible show/hide-password eye on the right side of a masked textbox.
        public static TextBox Reveal(TextBox t)
        {
            // Starts masked; each click on the eye flips this flag, and the colour and text follow
            // it.
            t.UseSystemPasswordChar = true;
            var eye = new Label { Dock = DockStyle.Right, Width = S(30), Cursor = Cursors.Hand,
                TextAlign = System.Drawing.ContentAlignment.MiddleCenter, BackColor = Color.White, ForeColor = Muted,
                Font = Icons.Available ? Icons.Font(11f) : F(7.5f, FontStyle.Bold),
                Text = Icons.Available ? "\uE7B3" : "Show", UseMnemonic = false };
            new ToolTip().SetToolTip(eye, "Show / hide password");
            eye.Click += delegate
            {
                // After toggling, focus returns to the box with the caret at the end, so typing
                // continues where it left off.
                t.UseSystemPasswordChar = !t.UseSystemPasswordChar;
                eye.ForeColor = t.UseSystemPasswordChar ? Muted : Gfx.Blue;
                if (!Icons.Available) eye.Text = t.UseSystemPasswordChar ? "Show" : "Hide";
                t.Focus(); t.SelectionStart = t.TextLength;
            };
            // The eye is a child of the textbox itself, docked to its right edge, so it moves and
            // resizes with the box.
            t.Controls.Add(eye);

            // Keep typed text out from under the eye (EM_SETMARGINS right margin).
            Action margin = delegate
            {
                // The right margin is passed in the high word of lParam, hence the shift by 16; a
                // 30-pixel eye becomes 30 << 16. Any failure is ignored and the text simply runs
                // under the eye.
                try { SendMessage(t.Handle, 0xD3, (IntPtr)2, (IntPtr)(eye.Width << 16)); } catch { }
            };
            // The message needs a window handle, so if none exists yet the call is deferred until
            // HandleCreated.
            if (t.IsHandleCreated) margin(); else t.HandleCreated += delegate { margin(); };
            return t;
        }

        // Button with a Segoe MDL2 icon beside the text.
        public static Button IconBtn(string glyph, string text, BtnKind kind = BtnKind.Secondary, EventHandler click = null)
        {
            // The cast holds because Btn always builds a RoundButton.
            var b = (RoundButton)Btn(text, kind, click, 0);
            b.Glyph = glyph;
            return b;
        }

        public static Label Lbl(string text, Font f = null, Color? color = null)
        {
            // The top margin of 9 scaled pixels, against 5 on text boxes, lines the label text up
            // with the inputs beside it in a flow row.
            return new Label { Text = text, AutoSize = true, Font = f ?? Body, ForeColor = color ?? Text, Margin = new Padding(S(3), S(9), S(3), S(3)) };
        }

        public static TextBox Txt(int width = 200)
        {
            return new TextBox { Width = S(width), Font = Body, Margin = new Padding(S(3), S(5), S(3), S(3)) };
        }

        public static ComboBox Combo(int width = 200, bool editable = false)
        {
            // Only editable combos allow free typing; the others are limited to their list.
            var c = new ComboBox { Width = S(width), Font = Body, DropDownStyle = editable ? ComboBoxStyle.DropDown : ComboBoxStyle.DropDownList,
                Margin = new Padding(S(3), S(5), S(3), S(3)) };
            if (editable) ComboSearch.Attach(c);   // type-to-filter on long searchable lists
            return c;
        }

        public static DateTimePicker Date(int width = 130, bool checkable = false)
        {
            // With checkable set, the picker shows a checkbox so the date can be left unset.
            return new DateTimePicker { Width = S(width), Font = Body, Format = DateTimePickerFormat.Custom,
                CustomFormat = "yyyy-MM-dd", ShowCheckBox = checkable, Margin = new Padding(S(3), S(5), S(3), S(3)) };
        }

        // Filter toolbars look like soft toolbar sections: rounded card with
        // generous padding + bottom margin. Styling applies the first time the
        // panel is parented (typically in Page.OnLoad).
        public static void ToolbarCard(FlowLayoutPanel f)
        {
            // The Tag marker makes repeat calls no-ops, so the Paint handler is never attached
            // twice; it also takes over the panel's Tag.
            if (f.Tag as string == "card") return;
            f.Tag = "card";
            f.BackColor = Ui.Card;
            f.Padding = new Padding(S(12), S(9), S(12), S(9));
            f.Margin = new Padding(0, 0, 0, S(10));
            f.Paint += delegate(object s, PaintEventArgs e)
            {
                e.Graphics.Clear(Ui.Bg);   // the soft drop shadow shows through transparent corners
                // The card is drawn 6 scaled pixels shorter than the panel, leaving a bottom strip
                // for the shadow.
                Gfx.Card(e.Graphics, new Rectangle(0, 0, f.Width, f.Height - S(6)), S(12), null);
            };
            // The painting depends on the panel size, so any resize forces a full repaint.
            f.Resize += delegate { f.Invalidate(); };
            // keep enough bottom padding that no child sits on the shadow row
            f.Padding = new Padding(S(12), S(9), S(12), S(9) + S(6));
        }

        public static FlowLayoutPanel Flow(DockStyle dock = DockStyle.Top)
        {
            // GrowAndShrink lets the toolbar height follow its wrapped rows of controls.
            return new FlowLayoutPanel { Dock = dock, AutoSize = true, AutoSizeMode = AutoSizeMode.GrowAndShrink,
                WrapContents = true, Padding = new Padding(0, 0, 0, S(6)), BackColor = Color.Transparent };
        }

        public static DataGridView Grid()
        {
            var g = new DataGridView
            {
                Dock = DockStyle.Fill, ReadOnly = true, AllowUserToAddRows = false, AllowUserToDeleteRows = false,
                AllowUserToResizeRows = false, SelectionMode = DataGridViewSelectionMode.FullRowSelect, MultiSelect = false,
                RowHeadersVisible = false, AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
                BackgroundColor = Card, BorderStyle = BorderStyle.None, CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal,
                GridColor = Border, EnableHeadersVisualStyles = false,
                ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing,
                ColumnHeadersHeight = S(36), Font = Body
            };
            // Row and header heights go through S so rows stay readable at high DPI.
            g.RowTemplate.Height = S(32);
            g.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(242, 244, 252);
            g.ColumnHeadersDefaultCellStyle.ForeColor = Color.FromArgb(30, 41, 89);
            g.ColumnHeadersDefaultCellStyle.SelectionBackColor = Color.FromArgb(242, 244, 252);
            g.ColumnHeadersDefaultCellStyle.Font = Bold;
            g.ColumnHeadersDefaultCellStyle.Padding = new Padding(S(4), 0, S(4), 0);
            g.ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.None;
            g.ColumnHeadersDefaultCellStyle.WrapMode = DataGridViewTriState.False;
            g.DefaultCellStyle.WrapMode = DataGridViewTriState.False;
            g.DefaultCellStyle.SelectionBackColor = Color.FromArgb(232, 234, 255);
            g.DefaultCellStyle.SelectionForeColor = Text;
            g.DefaultCellStyle.ForeColor = Text;
            g.DefaultCellStyle.Padding = new Padding(S(4), 0, S(4), 0);
            g.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(249, 250, 254);
            g.GridColor = Color.FromArgb(236, 239, 247);
            // Columns only exist after binding, so formatting runs on every DataBindingComplete
            // and covers each new data source.
            g.DataBindingComplete += delegate { FormatColumns(g); };
            // Runs after the styling above, so anything it sets wins over these values.
            Skin.StyleGrid(g, false);
            return g;
        }

        // Hides raw id/Path columns, right-aligns numbers and formats them.
        public static void FormatColumns(DataGridView g)
        {
            foreach (DataGridViewColumn c in g.Columns)
            {
                // Columns named exactly "id" or "Path" stay in the data, so SelectedId can still
                // read id, but are hidden from view.
                if (c.Name == "id" || c.Name == "Path") { c.Visible = false; continue; }
                Type t = c.ValueType;
                if (t == typeof(double))
                {
                    // Quantity columns show up to three decimals and drop trailing zeros; 2.5
                    // shows as "2.5" and 1234 as "1,234". Other doubles always show two, such as
                    // "1,234.00".
                    c.DefaultCellStyle.Format = IsQty(c.Name) ? "#,##0.###" : "#,##0.00";
                    c.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight;
                    c.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight;
                }
                else if (t == typeof(long))
                {
                    c.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight;
                    c.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight;
                }
                // Applies to every column, hidden ones included.
                c.SortMode = DataGridViewColumnSortMode.Automatic;
            }
        }

        static bool IsQty(string n)
        {
            // Any name containing "Stock" counts, so both "Min Stock" and "Stock Value" match; the
            // other names must match exactly and are case-sensitive.
            return n.Contains("Stock") || n == "Qty" || n == "Opening" || n == "Purchased" || n == "Sold"
                   || n == "Closing" || n == "Min Stock";
        }

        public static long SelectedId(DataGridView g)
        {
            // Returns 0 when no row is current or the grid has no id column; callers use 0 to mean
            // nothing is selected.
            if (g.CurrentRow == null || !g.Columns.Contains("id")) return 0;
            object v = g.CurrentRow.Cells["id"].Value;
            // A null or DBNull cell also gives 0; other values go through Convert.ToInt64.
            return v == null || v is DBNull ? 0 : Convert.ToInt64(v);
        }

        public static Panel CardPanel(Control inner, int pad = 12)
        {
            // Padding is never below 4 design pixels, whatever pad is passed.
            var p = new Panel { Dock = DockStyle.Fill, BackColor = Card, Padding = new Padding(S(Math.Max(pad, 4))) };
            p.Paint += delegate(object s, PaintEventArgs e)
            {
                e.Graphics.Clear(Ui.Bg);   // shadow shows through the transparent corners
                Gfx.Card(e.Graphics, new Rectangle(0, 0, p.Width, p.Height), S(10), null);
            };
            p.Resize += delegate { p.Invalidate(); };
            // Fill docking makes the inner control take the whole area inside the padding.
            inner.Dock = DockStyle.Fill;
            p.Controls.Add(inner);
            return p;
        }

        // ---------------------------------------------------------------- dialogs
        public static void Info(string m) { MessageBox.Show(m, "BRANOLIO", MessageBoxButtons.OK, MessageBoxIcon.Information); }
        /// <summary>
        /// All three helpers share the "BRANOLIO" caption; only Error changes it.
        /// </summary>
        public static void Warn(string m) { MessageBox.Show(m, "BRANOLIO", MessageBoxButtons.OK, MessageBoxIcon.Warning); }
        public static void Error(string m) { MessageBox.Show(m, "BRANOLIO - Error", MessageBoxButtons.OK, MessageBoxIcon.Error); }

        // Small in-app text prompt (reason / remarks).
        // Returns null when the user cancels, otherwise the trimmed text.
        public static string AskText(string title, string message, string label, string okText)
        {
            using (var f = new FormDialog(title, 560))
            {
                f.Note(message);
                var t = Txt(360);
                f.Row(label, t);
                f.SetOkText(okText);
                f.OnSave = delegate
                {
                    // Fewer than 3 characters after trimming shows a warning and makes the save
                    // check return false.
                    if (t.Text.Trim().Length < 3) { Warn("Please write the reason (at least 3 letters)."); return false; }
                    return true;
                };
                // Returns the trimmed text only on an OK result; any other result gives null.
                return f.ShowDialog(Form.ActiveForm) == DialogResult.OK ? t.Text.Trim() : null;
            }
        }

        public static bool Confirm(string m)
        {
            // Button2 makes No the default, so pressing Enter declines.
            return MessageBox.Show(m, "BRANOLIO - Please confirm", MessageBoxButtons.YesNo,
                MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) == DialogResult.Yes;
        }

        /// <summary>
        /// Returns true only if the action finished. Business errors show as warnings and database
        /// errors as errors with a prefix; the specific catches come before the general one.
        /// </summary>
        public static bool Try(Action a)
        {
            try { a(); return true; }
            catch (BizException ex) { Warn(ex.Message); return false; }
            catch (DbException ex) { Error("Database error:\n" + ex.Message); return false; }
            catch (Exception ex) { Error(ex.Message); return false; }
        }

        // ---------------------------------------------------------------- parsing
        public static double ParseNum(string s, string field)
        {
            // Thousands separators are removed first and the invariant culture is used, so
            // "1,234.5" gives 1234.5 whatever the Windows locale.
            s = (s ?? "").Replace(",", "").Trim();
            // Blank or null input counts as 0 instead of an error.
            if (s == "") return 0;
            double v;
            // NaN and infinity are rejected too; input such as "abc" throws a BizException naming
            // the field, which Try shows as a warning.
            if (!double.TryParse(s, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out v) || double.IsNaN(v) || double.IsInfinity(v))
                throw new BizException(field + " must be a number.");
            return v;
        }

        /// <summary>
        /// Money format with two decimals: 1234.5 gives "1,234.50". Q follows the quantity grid
        /// format, so 3 gives "3".
        /// </summary>
        public static string N(double v) { return v.ToString("#,##0.00", System.Globalization.CultureInfo.InvariantCulture); }
        public static string Q(double v) { return v.ToString("#,##0.###", System.Globalization.CultureInfo.InvariantCulture); }

        public static bool RequireAdmin()
        {
            // A null session fails the check just as a non-admin user does.
            if (App.Session != null && App.Session.IsAdmin) return true;
            Warn("Only an administrator can do this.");
            return false;
        }

        // ---------------------------------------------------------------- export/print bars
        // Toolbar with export and print buttons for a report.
        public static FlowLayoutPanel ExportBar(Func<ReportData> build)
        {
            // The build delegate runs on every click, so each export or print uses fresh data.
            var f = Ui.Flow(DockStyle.Top);
            f.Controls.Add(Btn("Export PDF", BtnKind.Secondary, delegate { Export(build, ".pdf"); }, 0));
            f.Controls.Add(Btn("Export Excel", BtnKind.Secondary, delegate { Export(build, ".xlsx"); }, 0));
            f.Controls.Add(Btn("Print Preview", BtnKind.Secondary, delegate { Try(delegate { ReportPrinter.Preview(build()); }); }, 0));
            f.Controls.Add(Btn("Print", BtnKind.Secondary, delegate { Try(delegate { ReportPrinter.Print(build()); }); }, 0));
            return f;
        }

        // Print actions opened from a report row (e.g. a voucher's right-click
        // Print ▸): preview / direct print / save as PDF or Excel.
        public static void PrintMenu(Control owner, Func<ReportData> build)
        {
            var menu = new ContextMenuStrip { Font = Body };
            menu.Items.Add("Print Preview", null, delegate { Try(delegate { ReportPrinter.Preview(build()); }); });
            menu.Items.Add("Print", null, delegate { Try(delegate { ReportPrinter.Print(build()); }); });
            menu.Items.Add("Save as PDF", null, delegate { Export(build, ".pdf"); });
            menu.Items.Add("Save as Excel", null, delegate { Export(build, ".xlsx"); });
            // The cursor's screen position is turned into owner client coordinates so the menu
            // opens where the user clicked.
            menu.Show(owner, owner.PointToClient(Cursor.Position));
        }

        // Right-click menu to preview a single letter or save all given letters as one PDF.
        public static void Letters(Control owner, List<ReportData> letters)
        {
            var menu = new ContextMenuStrip { Font = Body };
            // Preview is offered only for a single letter; saving always writes every given
            // letter.
            if (letters.Count == 1)
                menu.Items.Add("Print Preview", null, delegate { Try(delegate { ReportPrinter.Preview(letters[0]); }); });
            menu.Items.Add("Save as PDF (" + letters.Count + " letter" + (letters.Count == 1 ? "" : "s") + ")", null, delegate
            {
                Try(delegate
                {
                    using (var dlg = new SaveFileDialog())
                    {
                        dlg.Filter = "PDF file (*.pdf)|*.pdf";
                        // One letter uses its own file name; several get a time-stamped combined
                        // name.
                        dlg.FileName = letters.Count == 1 ? letters[0].SafeFileName(".pdf")
                            : "Account_Confirmation_Letters_" + DateTime.Now.ToString("yyyyMMdd_HHmm") + ".pdf";
                        // If the reports folder cannot be created, the error is ignored and the
                        // dialog opens in its default folder.
                        try { System.IO.Directory.CreateDirectory(DataPaths.ReportsDir); dlg.InitialDirectory = DataPaths.ReportsDir; } catch { }
                        if (dlg.ShowDialog() != DialogResult.OK) return;
                        // All letters are written into one PDF file.
                        PdfWriter.WriteMany(letters, dlg.FileName);
                        if (MessageBox.Show("Saved:\n" + dlg.FileName + "\n\nOpen the file now?", "BRANOLIO", MessageBoxButtons.YesNo, MessageBoxIcon.Information) == DialogResult.Yes)
                            OpenPath(dlg.FileName);
                    }
                });
            });
            menu.Show(owner, owner.PointToClient(Cursor.Position));
        }

        public static void Export(Func<ReportData> build, string ext)
        {
            Try(delegate
            {
                // The report is built before the dialog opens, so a build failure is reported by
                // Try before the user picks a path.
                ReportData data = build();
                using (var dlg = new SaveFileDialog())
                {
                    dlg.Filter = ext == ".pdf" ? "PDF file (*.pdf)|*.pdf" : "Excel workbook (*.xlsx)|*.xlsx";
                    dlg.FileName = data.SafeFileName(ext);
                    try { System.IO.Directory.CreateDirectory(DataPaths.ReportsDir); dlg.InitialDirectory = DataPaths.ReportsDir; } catch { }
                    if (dlg.ShowDialog() != DialogResult.OK) return;
                    if (ext == ".pdf") PdfWriter.Write(data, dlg.FileName); else XlsxWriter.Write(data, dlg.FileName);
                    // AfterPrint runs only for PDF saves, not for Excel, and only after the file
                    // is written.
                    if (ext == ".pdf" && data.AfterPrint != null) data.AfterPrint("Saved as PDF");
                    if (MessageBox.Show("Saved:\n" + dlg.FileName + "\n\nOpen the file now?", "BRANOLIO", MessageBoxButtons.YesNo, MessageBoxIcon.Information) == DialogResult.Yes)
                        OpenPath(dlg.FileName);
                }
            });
        }

        public static void OpenPath(string p)
        {
            // Shell execute opens the file with its associated program; failure shows a warning
            // and does not throw.
            try { System.Diagnostics.Process.Start(new System.Diagnostics.ProcessStartInfo(p) { UseShellExecute = true }); }
            catch (Exception ex) { Warn("Could not open: " + ex.Message); }
        }
    }

    // ComboBox item carrying an id.
    public class Item
    {
        /// <summary>
        /// Tag carries any extra object the caller wants attached to the entry.
        /// </summary>
        public long Id; public string Text; public object Tag;
        public Item(long id, string text, object tag = null) { Id = id; Text = text; Tag = tag; }
        /// <summary>
        /// ComboBox shows ToString, so the list displays Text while code reads Id.
        /// </summary>
        public override string ToString() { return Text; }
    }
}

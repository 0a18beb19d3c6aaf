/*
 * Provides two Windows Forms screens: a Bikram Sambat month picker and an opening-balances editor.
 * BsCalendar converts a starting AD date to a BS year and month through NepaliDate, draws that
 * month as a grid of day buttons, and returns the AD date the user picks in Selected with
 * DialogResult OK. OpeningPage loads ledger and product opening figures into two editable
 * DataTables, with saved draft values taking precedence. It recalculates the debit, stock and
 * credit tally on every edit, then passes the collected figures to OpeningService. That service
 * saves them as a draft, finalizes them or unlocks them, and the page reloads after each of these
 * actions.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Windows.Forms;
using Zenretra.Core;

namespace Zenretra.UI
{
    public class BsCalendar : Form
    {
        /// <summary>
        /// BS year and month currently on screen; Step, the combo handlers and Render all read and
        /// write them.
        /// </summary>
        int _y, _m;
        /// <summary>
        /// The chosen AD date; it starts as the date passed in and is overwritten only by a day
        /// click or the Today button.
        /// </summary>
        public DateTime Selected;
        readonly Label _title;
        readonly TableLayoutPanel _grid;
        readonly ComboBox _year, _month;
        /// <summary>
        /// Set while Render pushes _y and _m into the combos, so their SelectedIndexChanged
        /// handlers do not write back or call Render again.
        /// </summary>
        bool _loading;

        public BsCalendar(DateTime current)
        {
            Selected = current;
            int d;
            // Only the BS year and month are kept; the day is discarded because the grid always
            // shows the whole month.
            NepaliDate.FromAD(current, out _y, out _m, out d);

            FormBorderStyle = FormBorderStyle.FixedToolWindow;
            Text = "Nepali Calendar (BS)";
            StartPosition = FormStartPosition.Manual;
            ShowInTaskbar = false; KeyPreview = true;
            ClientSize = new Size(Ui.S(380), Ui.S(330));
            BackColor = Color.White; Font = Ui.Body;

            var nav = new FlowLayoutPanel { Dock = DockStyle.Top, Height = Ui.S(40), Padding = new Padding(Ui.S(4)), WrapContents = false };
            var prev = Ui.Btn("<", Ui.BtnKind.Secondary, (s, e) => Step(-1), 36);
            prev.MinimumSize = new Size(Ui.S(36), Ui.S(30)); prev.Height = Ui.S(30);
            var next = Ui.Btn(">", Ui.BtnKind.Secondary, (s, e) => Step(1), 36);
            next.MinimumSize = new Size(Ui.S(36), Ui.S(30)); next.Height = Ui.S(30);
            _year = Ui.Combo(80, false);
            _month = Ui.Combo(110, false);
            // Items are boxed ints, so Render can select one with SelectedItem = _y because boxed
            // ints compare by value.
            for (int y = NepaliDate.FirstYear; y <= NepaliDate.MaxYear; y++) _year.Items.Add(y);
            _month.Items.AddRange(NepaliDate.Months);
            _year.SelectedIndexChanged += (s, e) => { if (!_loading) { _y = (int)_year.SelectedItem; Render(); } };
            _month.SelectedIndexChanged += (s, e) => { if (!_loading) { _m = _month.SelectedIndex + 1; Render(); } };
            var today = Ui.Btn("Today", Ui.BtnKind.Secondary, (s, e) => { Selected = DateTime.Today; DialogResult = DialogResult.OK; Close(); }, 60);
            today.Height = Ui.S(30); today.MinimumSize = new Size(Ui.S(60), Ui.S(30));
            nav.Controls.Add(prev); nav.Controls.Add(_year); nav.Controls.Add(_month); nav.Controls.Add(next); nav.Controls.Add(today);

            _title = new Label { Dock = DockStyle.Top, Height = Ui.S(22), TextAlign = ContentAlignment.MiddleCenter, ForeColor = Ui.Muted, Font = Ui.F(9, FontStyle.Regular) };
            _grid = new TableLayoutPanel { Dock = DockStyle.Fill, ColumnCount = 7, RowCount = 7, Padding = new Padding(Ui.S(4)) };
            for (int c = 0; c < 7; c++) _grid.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 14.2857f));
            _grid.RowStyles.Add(new RowStyle(SizeType.Absolute, Ui.S(22)));
            for (int r = 0; r < 6; r++) _grid.RowStyles.Add(new RowStyle(SizeType.Percent, 16.6667f));

            Controls.Add(_grid); Controls.Add(_title); Controls.Add(nav);
            KeyDown += (s, e) => { if (e.KeyCode == Keys.Escape) Close(); else if (e.KeyCode == Keys.PageUp) Step(-1); else if (e.KeyCode == Keys.PageDown) Step(1); };
            // Closing on loss of focus acts as a cancel; after a day or Today click, DialogResult
            // is already OK and is left unchanged.
            Deactivate += (s, e) => { if (DialogResult == DialogResult.None) Close(); };
            Render();
        }

        /// <summary>
        /// Callers pass +1 or -1, so a single wrap step is enough: at month 12 of 2080, Step(1)
        /// gives month 13, which wraps to month 1 of 2081. The result is then clamped to the range
        /// from Baisakh of NepaliDate.FirstYear to the last month of NepaliDate.MaxYear.
        /// </summary>
        void Step(int months)
        {
            _m += months;
            if (_m < 1) { _m = 12; _y--; }
            if (_m > 12) { _m = 1; _y++; }
            if (_y < NepaliDate.FirstYear) { _y = NepaliDate.FirstYear; _m = 1; }
            if (_y > NepaliDate.MaxYear) { _y = NepaliDate.MaxYear; _m = 12; }
            Render();
        }

        void Render()
        {
            // Setting SelectedItem and SelectedIndex raises SelectedIndexChanged; the flag makes
            // those handlers do nothing.
            _loading = true;
            _year.SelectedItem = _y;
            _month.SelectedIndex = _m - 1;
            _loading = false;

            _grid.SuspendLayout();
            // The grid is rebuilt from scratch on every render, including the weekday header in
            // row 0.
            _grid.Controls.Clear();
            string[] dow = { "Sun", "Mon", "Tue", "Wed", "Thu", "Fri", "Sat" };
            // Column 6 is Saturday, which is drawn in the danger colour both here and in the day
            // buttons.
            for (int c = 0; c < 7; c++)
                _grid.Controls.Add(new Label { Text = dow[c], Dock = DockStyle.Fill, TextAlign = ContentAlignment.MiddleCenter, ForeColor = c == 6 ? Ui.Danger : Ui.Muted, Font = Ui.F(8.5f, FontStyle.Bold) }, c, 0);

            // The BS month is laid out by AD dates: day d is first + (d - 1). For example, a
            // 31-day month that starts on an AD Friday covers first to first + 30.
            DateTime first = NepaliDate.ToAD(_y, _m, 1);
            int days = NepaliDate.DaysInMonth(_y, _m);
            DateTime adLast = first.AddDays(days - 1);
            _title.Text = NepaliDate.Months[_m - 1] + " " + _y + "  =  " + first.ToString("dd MMM yyyy") + " to " + adLast.ToString("dd MMM yyyy");

            // DayOfWeek counts Sunday as 0, which matches the column order of the header. Six day
            // rows hold 42 cells, so a month that starts in column 6 still fits 36 days.
            int col = (int)first.DayOfWeek, row = 1;
            for (int d = 1; d <= days; d++)
            {
                DateTime ad = first.AddDays(d - 1);
                bool sel = ad == Selected.Date, today = ad == DateTime.Today;
                // Each button shows the BS day number over the AD day of month. Tag carries the AD
                // date, which the click handler copies into Selected.
                var btn = new Button { Text = d + "\n" + ad.Day, Dock = DockStyle.Fill, FlatStyle = FlatStyle.Flat, Margin = new Padding(1), Tag = ad, Font = Ui.F(9, sel ? FontStyle.Bold : FontStyle.Regular), Cursor = Cursors.Hand, UseVisualStyleBackColor = false,
                    BackColor = sel ? Ui.Accent : today ? Color.FromArgb(219, 234, 254) : Color.White, ForeColor = sel ? Color.White : (col == 6 ? Ui.Danger : Ui.Text) };
                btn.FlatAppearance.BorderColor = Ui.Border;
                btn.Click += (s, e) => { Selected = (DateTime)((Button)s).Tag; DialogResult = DialogResult.OK; Close(); };
                _grid.Controls.Add(btn, col, row);
                // After Saturday, the next day moves to column 0 of the following row.
                if (++col > 6) { col = 0; row++; }
            }
            _grid.ResumeLayout();
        }
    }


    /// <summary>
    /// Shows the ledger tally live and saves only the rows in the two DataTables, not what the
    /// grids show through the search filter.
    /// </summary>
    public class OpeningPage : Page
    {
        DataGridView _ledgers, _stock;
        DataTable _ledgerTable, _stockTable;
        Label _status;
        TextBox _search;
        /// <summary>
        /// Set by any cell edit and cleared after a reload or save; Reload checks it before
        /// discarding edits.
        /// </summary>
        bool _dirty;
        Label _state;
        Button _finalizeBtn, _unlock, _saveBtn;

        public OpeningPage() : base("Opening Balances", "Enter balances on the day you start using BRANOLIO. Save as DRAFT while checking (drafts are not posted to accounts). The main user FINALIZES when debit + opening stock = credit.")
        {
            var bar = Ui.Flow(DockStyle.Top);
            _saveBtn = Ui.Btn("Save Draft  (Ctrl+S)", Ui.BtnKind.Primary, (s, e) => Save());
            // The Save button is added when there is no session or when the session is admin.
            // Finalize and Unlock below require an admin session.
            if (App.Session == null || App.Session.IsAdmin) bar.Controls.Add(_saveBtn);
            _finalizeBtn = Ui.Btn("Finalize & Post", Ui.BtnKind.Success, (s, e) => DoFinalize());
            _unlock = Ui.Btn("Unlock", Ui.BtnKind.Danger, (s, e) =>
            {
                // Unlocking leaves the posted figures in place until the next finalize, as the
                // prompt says.
                if (!Ui.Confirm("Unlock the finalized opening balances?\nThey stay posted until you finalize again.")) return;
                if (Ui.Try(OpeningService.Unlock)) RefreshData();
            });
            if (App.Session != null && App.Session.IsAdmin) { bar.Controls.Add(_finalizeBtn); bar.Controls.Add(_unlock); }
            bar.Controls.Add(Ui.Btn("Reload", Ui.BtnKind.Secondary, (s, e) => { if (_dirty && !Ui.Confirm("Discard unsaved changes?")) return; RefreshData(); }));
            bar.Controls.Add(Ui.Lbl("   Search:"));
            _search = Ui.Txt(200); _search.TextChanged += (s, e) => Filter();
            bar.Controls.Add(_search);
            _state = new Label { AutoSize = true, Font = Ui.Bold, Margin = new Padding(Ui.S(16), Ui.S(9), 0, 0) };
            bar.Controls.Add(_state);

            _ledgers = MakeGrid();
            _stock = MakeGrid();

            var tabs = new TabControl { Dock = DockStyle.Fill, Font = Ui.Body, Padding = new Point(Ui.S(14), Ui.S(5)) };
            var ledgerTab = new TabPage("Ledger balances (assets, liabilities, capital, parties)") { BackColor = Color.White, Padding = new Padding(Ui.S(6)) };
            var stockTab = new TabPage("Opening stock (product-wise)") { BackColor = Color.White, Padding = new Padding(Ui.S(6)) };
            ledgerTab.Controls.Add(_ledgers); stockTab.Controls.Add(_stock);
            tabs.TabPages.Add(ledgerTab); tabs.TabPages.Add(stockTab);

            _status = new Label { Dock = DockStyle.Bottom, Height = Ui.S(40), Font = Ui.F(11, FontStyle.Bold), TextAlign = ContentAlignment.MiddleLeft, Padding = new Padding(Ui.S(6), 0, 0, 0) };
            Body.Controls.Add(tabs); Body.Controls.Add(_status); Body.Controls.Add(bar);
        }

        DataGridView MakeGrid()
        {
            var g = Ui.Grid();
            g.ReadOnly = false;
            g.SelectionMode = DataGridViewSelectionMode.CellSelect;
            g.EditMode = DataGridViewEditMode.EditOnKeystrokeOrF2;
            // RowIndex -1 is the header row. Every other change marks the page dirty and
            // recomputes the totals.
            g.CellValueChanged += (s, e) => { if (e.RowIndex >= 0) { _dirty = true; Recalc(); } };
            // Stops the grid from throwing when text that is not a number is typed into a double
            // column; the cell keeps its old value.
            g.DataError += (s, e) => { e.ThrowException = false; Ui.Warn("Please enter a number."); };
            // Binding to a new DataSource regenerates the columns, so read-only flags and colours
            // must be applied again after each bind.
            g.DataBindingComplete += (s, e) => { ApplyGridStyle(g); };
            return g;
        }

        void ApplyGridStyle(DataGridView g)
        {
            foreach (DataGridViewColumn c in g.Columns)
            {
                // Only these four columns accept input. id, names, group, unit and the computed
                // Value stay read-only; sorting is turned off so the DefaultView order holds.
                bool editable = c.Name == "Debit" || c.Name == "Credit" || c.Name == "Qty" || c.Name == "Rate";
                c.ReadOnly = !editable;
                c.DefaultCellStyle.BackColor = editable ? Color.FromArgb(255, 251, 235) : Color.White;
                c.SortMode = DataGridViewColumnSortMode.NotSortable;
            }
        }

        public override bool HandleKey(Keys k) { return false; }
        protected override bool ProcessCmdKey(ref Message msg, Keys keyData)
        {
            // Ctrl+S saves from anywhere on the page, including while a cell is being edited.
            if (keyData == (Keys.S | Keys.Control)) { Save(); return true; }
            return base.ProcessCmdKey(ref msg, keyData);
        }

        public override void RefreshData()
        {
            _ledgerTable = new DataTable();
            _ledgerTable.Columns.Add("id", typeof(long));
            _ledgerTable.Columns.Add("Ledger");
            _ledgerTable.Columns.Add("Group");
            _ledgerTable.Columns.Add("Debit", typeof(double));
            _ledgerTable.Columns.Add("Credit", typeof(double));
            var ldict = OpeningService.DraftLedgers();
            var sdict = OpeningService.DraftStock();
            // Only balance-sheet ledgers are listed. The STOCK_OB and RETAINED system ledgers are
            // left out, since opening stock is entered on the product tab.
            foreach (var l in Accounting.Ledgers(false))
            {
                if (!l.IsBS || l.SystemKey == "STOCK_OB" || l.SystemKey == "RETAINED") continue;
                double net;
                // A saved draft value wins over the ledger's stored opening. The net is positive
                // for debit, so -5000 fills Credit with 5000, and 0 leaves both cells empty.
                if (!ldict.TryGetValue(l.Id, out net)) net = l.OpeningNetDr;
                _ledgerTable.Rows.Add(l.Id, l.Name, l.GroupName,
                    net > 0 ? (object)net : DBNull.Value,
                    net < 0 ? (object)(-net) : DBNull.Value);
            }
            _ledgerTable.DefaultView.Sort = "Group, Ledger";
            _ledgers.DataSource = _ledgerTable.DefaultView;

            // Value is computed by SQL here, but Recalc keeps it equal to the rounded Qty times
            // Rate after every edit.
            _stockTable = App.Db.Query("SELECT id, code AS Code, name AS Product, unit AS Unit, opening_stock AS Qty, opening_rate AS Rate, opening_stock * opening_rate AS Value FROM products WHERE active=1 ORDER BY name");
            // The query result is copied into columns with fixed types, so grid edits are parsed
            // as doubles and Convert and N read them as numbers.
            _stockTable = Retype(_stockTable);
            foreach (DataRow r in _stockTable.Rows)
            {
                double[] v;
                // A draft entry holds {qty, rate}; when one exists, it replaces the product's
                // stored opening figures.
                if (sdict.TryGetValue((long)r["id"], out v)) { r["Qty"] = v[0]; r["Rate"] = v[1]; r["Value"] = App.R2(v[0] * v[1]); }
            }
            _stock.DataSource = _stockTable.DefaultView;

            bool final = OpeningService.IsFinal;
            _state.Text = final ? "FINALIZED (locked)" : (OpeningService.HasDraft ? "DRAFT - not yet posted" : "Draft mode - not finalized");
            _state.ForeColor = final ? Ui.Success : Ui.WarnColor;
            // A finalized set is locked: both grids become read-only, Save and Finalize are
            // disabled, and only Unlock stays enabled.
            _ledgers.ReadOnly = final; _stock.ReadOnly = final;
            _saveBtn.Enabled = !final;
            _finalizeBtn.Enabled = !final;
            _unlock.Enabled = final;
            _dirty = false;
            Recalc();
            // When opening vouchers exist, the subtitle notes that these figures apply only to the
            // first year.
            if (App.Db.ScalarLong("SELECT COUNT(*) FROM vouchers WHERE is_opening=1") > 0)
                Subtitle.Text = "Year-end Close has carried balances forward. These openings apply to the FIRST year only; later years use the opening voucher.";
        }

        static DataTable Retype(DataTable src)
        {
            var t = new DataTable();
            t.Columns.Add("id", typeof(long)); t.Columns.Add("Code"); t.Columns.Add("Product"); t.Columns.Add("Unit");
            t.Columns.Add("Qty", typeof(double)); t.Columns.Add("Rate", typeof(double)); t.Columns.Add("Value", typeof(double));
            // Each column is converted as it is copied; the value shape matches the table built
            // above.
            foreach (DataRow r in src.Rows)
                t.Rows.Add(r["id"], r["Code"], r["Product"], r["Unit"], Convert.ToDouble(r["Qty"]), Convert.ToDouble(r["Rate"]), Convert.ToDouble(r["Value"]));
            return t;
        }

        void Filter()
        {
            // Single quotes are doubled so the search text stays inside the quoted DataView
            // expression, and [, % and * are bracketed so LIKE takes them as plain characters.
            // An empty query clears both filters.
            string q = _search.Text.Trim().Replace("'", "''").Replace("[", "[[]").Replace("%", "[%]").Replace("*", "[*]");
            if (_ledgerTable != null) _ledgerTable.DefaultView.RowFilter = q == "" ? "" : "Ledger LIKE '%" + q + "%' OR Group LIKE '%" + q + "%'";
            if (_stockTable != null) _stockTable.DefaultView.RowFilter = q == "" ? "" : "Product LIKE '%" + q + "%' OR Code LIKE '%" + q + "%'";
        }

        /// <summary>
        /// Treats null or DBNull (an empty cell) as 0, so blank debit, credit, qty or rate cells
        /// add nothing.
        /// </summary>
        static double Num(object o) { return o == null || o is DBNull ? 0 : Convert.ToDouble(o); }
        void Recalc()
        {
            if (_ledgerTable == null || _stockTable == null) return;
            // Every row counts, including rows hidden by the search filter, because the loops read
            // Rows and not DefaultView.
            double dr = 0, cr = 0, st = 0;
            foreach (DataRow r in _ledgerTable.Rows) { dr += Num(r["Debit"]); cr += Num(r["Credit"]); }
            // Stock value is the sum of R2(qty × rate) per row; Value is written only when it
            // differs, so repeated calls change nothing.
            foreach (DataRow r in _stockTable.Rows) { st += App.R2(Num(r["Qty"]) * Num(r["Rate"])); if (Num(r["Value"]) != App.R2(Num(r["Qty"]) * Num(r["Rate"]))) r["Value"] = App.R2(Num(r["Qty"]) * Num(r["Rate"])); }
            // The rule is debit + stock = credit. With debit 100000, stock 20000 and credit
            // 115000, diff is 5000, which is shown as more debit; anything below 0.005 counts as
            // tallied.
            double diff = App.R2(dr + st - cr);
            _status.Text = "Debit: " + Ui.N(dr) + "     Opening stock: " + Ui.N(st) + "     Credit: " + Ui.N(cr) +
                (Math.Abs(diff) < 0.005 ? "     TALLIED" : "     Difference: " + Ui.N(Math.Abs(diff)) + (diff > 0 ? " (more debit - add capital/credit)" : " (more credit)"));
            _status.ForeColor = Math.Abs(diff) < 0.005 ? Ui.Success : Ui.Danger;
        }

        /// <summary>
        /// Builds the maps handed to OpeningService.SaveDraft, keyed by row id. Ledger values are a
        /// net debit, so Credit 5000 becomes -5000. Each product gets a {qty, rate} pair, zero rows
        /// included.
        /// </summary>
        void Collect(out Dictionary<long, double> led, out Dictionary<long, double[]> stk)
        {
            led = new Dictionary<long, double>();
            stk = new Dictionary<long, double[]>();
            foreach (DataRow r in _ledgerTable.Rows)
            {
                double d = Num(r["Debit"]), c = Num(r["Credit"]);
                // These exceptions are thrown inside the Ui.Try lambda in SaveDraftNow, so a false
                // result from Ui.Try stops both Save and DoFinalize.
                if (d < 0 || c < 0) throw new BizException("Amounts cannot be negative (" + r["Ledger"] + ").");
                if (d > 0 && c > 0) throw new BizException("Enter either debit or credit for " + r["Ledger"] + ", not both.");
                led[(long)r["id"]] = d - c;
            }
            foreach (DataRow r in _stockTable.Rows)
                stk[(long)r["id"]] = new[] { Num(r["Qty"]), Num(r["Rate"]) };
        }

        bool SaveDraftNow()
        {
            // EndEdit commits the cell still being typed into its DataTable; without it, the last
            // edit would be missing from Collect.
            if (_ledgers.IsCurrentCellInEditMode) _ledgers.EndEdit();
            if (_stock.IsCurrentCellInEditMode) _stock.EndEdit();
            Recalc();
            return Ui.Try(() =>
            {
                Dictionary<long, double> led; Dictionary<long, double[]> stk;
                Collect(out led, out stk);
                OpeningService.SaveDraft(led, stk);
            });
        }

        void Save()
        {
            // Checked here as well as through the disabled button, because Ctrl+S reaches Save
            // directly.
            if (OpeningService.IsFinal) { Ui.Warn("Opening balances are finalized. The main user can Unlock them."); return; }
            if (!SaveDraftNow()) return;
            _dirty = false;
            Ui.Info("Draft saved. It is NOT posted to accounts yet." + (App.Session != null && App.Session.IsAdmin ? "\nClick 'Finalize & Post' when the totals tally." : "\nThe main user will finalize it."));
            // Reloads the page from the draft just saved, which also resets the state label and
            // buttons.
            RefreshData();
        }

        void DoFinalize()
        {
            // Finalize runs on the draft, so what is on screen is saved first. If the confirm is
            // declined, the draft stays saved and the page reloads.
            if (!SaveDraftNow()) return;
            _dirty = false;
            if (!Ui.Confirm("Finalize the opening balances?\nThey will be posted to the accounts (ledgers, Trial Balance, Balance Sheet) and locked.")) { RefreshData(); return; }
            string msg = null;
            // The message returned by Finalize is shown only when the call succeeds; the page
            // reloads either way to show the locked or unchanged state.
            if (Ui.Try(delegate { msg = OpeningService.Finalize(); })) Ui.Info(msg);
            RefreshData();
        }
    }
}

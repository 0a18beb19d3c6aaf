/*
 * Builds one report screen from a set of flags: the constructor lays out only the parameter
 * controls the flags ask for, plus an action bar and a grid. RefreshData loads the choice lists,
 * keeps earlier selections, and then either runs the report or waits for a required choice.
 * RunReport checks the inputs in Run, calls the report's factory, and Fill turns the returned
 * ReportData into a string table for the grid. Format styles rows by their kind, and Drill passes
 * the row under a double-click or Enter to the report's drill action, then runs the report again.
 * The static OpenInvoice and OpenVoucher switch the session fiscal year to the record's own year
 * while its form is open.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Windows.Forms;
using Zenretra.Core;
using Zenretra.Reports;

namespace Zenretra.UI
{
    // One parameter strip + grid shared by every report screen. Each report supplies only what it
    // shows: which flags to build the strip with, and a factory that turns ReportParams into a
    // ReportData.
    public class ReportView : Page
    {
        /// <summary>
        /// Flags chosen by the report; Has tests them both when building the strip and when
        /// validating inputs.
        /// </summary>
        private readonly ReportFilters _flags;
        /// <summary>
        /// Report factory; it reads its inputs back through the public parameter properties on this
        /// view.
        /// </summary>
        private readonly Func<ReportView, ReportData> _build;
        /// <summary>
        /// Optional action for a drilled row; when it is null, double-click and Enter do nothing.
        /// </summary>
        private readonly Action<ReportView, ReportRow> _drill;

        /// <summary>
        /// Party, ledger, category and product combos stay null unless their flag is set, so every
        /// reader checks them for null first.
        /// </summary>
        private ComboBox _fy, _party, _ledger, _cat, _product;
        private NepDateBox _from, _to;
        private TextBox _search, _threshold;
        private DataGridView _grid;
        private Label _note;
        /// <summary>
        /// Last result shown; the export bar, SelectedTag, AllTags, Format and Drill all read it,
        /// and it is null until a run succeeds.
        /// </summary>
        private ReportData _data;
        /// <summary>
        /// False until the first RefreshData, which is the only call that picks the session's
        /// fiscal year and resets the dates.
        /// </summary>
        private bool _init;

        public ReportView(string title, string subtitle, ReportFilters flags, Func<ReportView, ReportData> build,
                          Action<ReportView, ReportRow> drill = null,
                          params KeyValuePair<string, Action<ReportView>>[] extra)
            : base(title, subtitle)
        {
            _flags = flags;
            _build = build;
            _drill = drill;

            // Controls are added left to right in the order below, so that order is the visible
            // order of the strip.
            var bar = Ui.Flow(DockStyle.Top);
            bar.Controls.Add(Ui.Lbl("Fiscal Year:"));
            _fy = Ui.Combo(110);
            bar.Controls.Add(_fy);
            _fy.SelectionChangeCommitted += (s, e) => ApplyFy();

            // Both date boxes always exist, even when not shown, so From, To and ApplyFy never
            // meet a null.
            _from = new NepDateBox(true);
            _to = new NepDateBox(true);
            if (Has(ReportFilters.Range))
            {
                bar.Controls.Add(Ui.Lbl("From (BS):"));
                bar.Controls.Add(_from);
                bar.Controls.Add(Ui.Lbl("To (BS):"));
                bar.Controls.Add(_to);
            }

            // An as-on report reuses the 'To' box as its single date, so To carries the as-on
            // date.
            if (Has(ReportFilters.AsOn))
            {
                bar.Controls.Add(Ui.Lbl("As on (BS):"));
                bar.Controls.Add(_to);
            }
            if (Has(ReportFilters.Customer) || Has(ReportFilters.Supplier) || Has(ReportFilters.AnyParty))
            {
                // The label follows the first matching flag: Customer, then Supplier, then a
                // generic party.
                bar.Controls.Add(Ui.Lbl(Has(ReportFilters.Customer) ? "Customer:" : Has(ReportFilters.Supplier) ? "Supplier:" : "Party:"));
                _party = Ui.Combo(240, true);
                bar.Controls.Add(_party);
            }

            if (Has(ReportFilters.Ledger))
            {
                bar.Controls.Add(Ui.Lbl("Ledger:"));
                _ledger = Ui.Combo(260, true);
                bar.Controls.Add(_ledger);
            }

            if (Has(ReportFilters.Product))
            {
                bar.Controls.Add(Ui.Lbl("Product:"));
                _product = Ui.Combo(280, true);
                bar.Controls.Add(_product);
            }

            if (Has(ReportFilters.Category))
            {
                bar.Controls.Add(Ui.Lbl("Category:"));
                _cat = Ui.Combo(140);
                bar.Controls.Add(_cat);
            }

            if (Has(ReportFilters.Search))
            {
                // The same text box serves as a product search beside a category filter, and as a
                // bill number search otherwise.
                bar.Controls.Add(Ui.Lbl(Has(ReportFilters.Category) ? "Product:" : "Bill No:"));
                _search = Ui.Txt(120);
                bar.Controls.Add(_search);
            }

            if (Has(ReportFilters.Threshold))
            {
                bar.Controls.Add(Ui.Lbl("Limit Rs:"));
                _threshold = Ui.Txt(100);
                // Starts at 100000, which matches the value Threshold returns when no limit box is
                // shown.
                _threshold.Text = "100000";
                _threshold.TextAlign = HorizontalAlignment.Right;
                bar.Controls.Add(_threshold);
            }

            bar.Controls.Add(Ui.Btn("Show  (F5)", Ui.BtnKind.Primary, (s, e) => RunReport()));

            // Export and view-specific actions live in their own bar, apart from the parameter strip.
            var actions = Ui.ExportBar(() => _data ?? Run());
            // Each extra verb becomes a button; the local act holds that entry's action so each
            // button runs its own verb against this view.
            foreach (var kv in extra)
            {
                var act = kv.Value;
                actions.Controls.Add(Ui.Btn(kv.Key, Ui.BtnKind.Success, (s, e) => Ui.Try(() => act(this))));
            }

            _grid = Ui.Grid();
            // Column order is the report's own.
            _grid.AllowUserToOrderColumns = false;
            _grid.CellFormatting += Format;
            _grid.CellDoubleClick += (s, e) => Drill(e.RowIndex);
            // Enter opens the current row too, so a report can be read with the keyboard.
            _grid.KeyDown += (s, e) =>
            {
                // Handling the key stops the grid's own Enter behaviour, so the drilled row stays
                // current.
                if (e.KeyCode == Keys.Return && _grid.CurrentRow != null)
                {
                    e.Handled = true;
                    Drill(_grid.CurrentRow.Index);
                }
            };

            _note = new Label
            {
                Dock = DockStyle.Bottom, Height = Ui.S(30), ForeColor = Ui.Muted,
                TextAlign = System.Drawing.ContentAlignment.MiddleLeft, Font = Ui.F(9.5f)
            };
            Body.Controls.Add(Ui.CardPanel(_grid));
            Body.Controls.Add(_note);
            Body.Controls.Add(actions);
            Body.Controls.Add(bar);
        }

        /// <summary>
        /// True only when every bit of f is set in the flags; a combined mask such as Customer plus
        /// Supplier needs both.
        /// </summary>
        private bool Has(ReportFilters f) { return (_flags & f) == f; }

        /// <summary>
        /// F5 is consumed here; every other key returns false to the caller.
        /// </summary>
        public override bool HandleKey(Keys k)
        {
            if (k == Keys.F5) { RunReport(); return true; }
            return false;
        }

        // ---------- parameters ----------
        public FiscalYear Fy { get { var it = _fy.SelectedItem as Item; return it == null ? null : it.Tag as FiscalYear; } }
        /// <summary>
        /// Empty string rather than null when no fiscal year is selected, so it can go straight
        /// into titles.
        /// </summary>
        public string FyName { get { return Fy == null ? "" : Fy.Name; } }
        public DateTime From { get { return _from.Value; } }
        public DateTime To { get { return _to.Value; } }
        /// <summary>
        /// 0 means no party chosen or "All"; the query loader adds "All" with id 0.
        /// </summary>
        public long PartyId { get { return SelectedId(_party); } }
        public string PartyName { get { return _party == null || _party.SelectedItem == null ? "" : _party.SelectedItem.ToString(); } }
        public long LedgerId { get { return SelectedId(_ledger); } }

        public long ProductId { get { return SelectedId(_product); } }
        public void SelectProduct(long id)
        {
            if (_product == null) return;
            foreach (Item it in _product.Items) if (it.Id == id) _product.SelectedItem = it;
        }
        public string Category { get { return _cat == null ? null : _cat.SelectedItem as string; } }
        public string Search { get { return _search == null ? "" : _search.Text; } }
        /// <summary>
        /// The text is parsed on every read, so a bad entry can fail at the moment the factory asks
        /// for it.
        /// </summary>
        public double Threshold { get { return _threshold == null ? 100000 : Ui.ParseNum(_threshold.Text, "Limit"); } }

        /// <summary>
        /// Returns 0 for a missing combo, an empty box, or typed text that matches no item.
        /// </summary>
        private static long SelectedId(ComboBox c)
        {
            if (c == null) return 0;
            // A name typed without picking a suggestion is matched against the list.
            if (c.SelectedItem == null && c.Text.Trim() != "")
                foreach (Item it in c.Items)
                    if (string.Equals(it.Text, c.Text.Trim(), StringComparison.OrdinalIgnoreCase))
                        c.SelectedItem = it;
            // For example, typing " cash " with no pick selects an item whose text is "Cash", and
            // that item's Id is returned.
            var selected = c.SelectedItem as Item;
            return selected == null ? 0 : selected.Id;
        }
        public object SelectedTag
        {
            get
            {
                // Grid rows map one to one onto _data.Rows because Fill builds the table from
                // them, and the bound check returns null for any index past them.
                return _data == null || _grid.CurrentRow == null || _grid.CurrentRow.Index >= _data.Rows.Count
                    ? null : _data.Rows[_grid.CurrentRow.Index].Tag;
            }
        }

        // Every printable record behind the current result, used by bulk-print verbs.
        public List<object> AllTags()
        {
            // Rows without a Tag, such as headings and totals, are left out.
            var r = new List<object>();
            if (_data != null) foreach (var row in _data.Rows) if (row.Tag != null) r.Add(row.Tag);
            return r;
        }

        public void SelectLedger(long id)
        {
            if (_ledger == null) return;
            foreach (Item it in _ledger.Items) if (it.Id == id) _ledger.SelectedItem = it;
        }

        public void SelectParty(long id)
        {
            if (_party == null) return;
            foreach (Item it in _party.Items) if (it.Id == id) _party.SelectedItem = it;
        }

        // ---------- data ----------
        public override void RefreshData()
        {
            // The current fiscal-year item is kept before the list is rebuilt, so the selection
            // can be restored by Id afterwards.
            var keepFy = _fy.SelectedItem;
            _fy.Items.Clear();
            foreach (var f in FiscalYearService.All()) _fy.Items.Add(new Item(f.Id, f.Name, f));
            // On the first call the session's fiscal year is preferred, falling back to the first
            // year in the list, and ApplyFy sets the dates. Later calls keep the user's year and
            // dates.
            if (!_init)
            {
                foreach (Item it in _fy.Items) if (App.Session.Fy != null && it.Id == App.Session.Fy.Id) _fy.SelectedItem = it;
                if (_fy.SelectedItem == null && _fy.Items.Count > 0) _fy.SelectedIndex = 0;
                ApplyFy();
            }
            else foreach (Item it in _fy.Items) if (keepFy != null && it.Id == ((Item)keepFy).Id) _fy.SelectedItem = it;

            // Parties - per DB (customers across all fiscal years).
            if (_party != null)
            {
                // Each list reads its current Id before clearing, then re-selects it afterwards,
                // so a refresh does not lose the user's choice.
                long keep = PartyId;
                _party.Items.Clear();
                // "WHERE 1=1" lets each filter be appended with AND; suppliers are further limited
                // to party_kind 'Normal'.
                string sql = "SELECT id, name FROM parties WHERE 1=1";
                if (Has(ReportFilters.Customer)) sql += " AND party_type IN ('Customer','Both')";
                if (Has(ReportFilters.Supplier)) sql += " AND party_type IN ('Supplier','Both') AND party_kind='Normal'";
                // "All" (id 0) is offered only when a party is optional; required-party reports
                // start with nothing selected.
                if (!Has(ReportFilters.PartyRequired)) _party.Items.Add(new Item(0, "All"));
                foreach (DataRow dr in App.Db.Query(sql + " ORDER BY name").Rows)
                    _party.Items.Add(new Item((long)dr["id"], (string)dr["name"]));
                SelectParty(keep);
                // When the kept party is gone, an optional-party report falls back to "All", while
                // a required one stays empty.
                if (_party.SelectedItem == null && _party.Items.Count > 0 && !Has(ReportFilters.PartyRequired)) _party.SelectedIndex = 0;
            }

            if (_ledger != null)
            {
                long keep = LedgerId;
                _ledger.Items.Clear();
                foreach (var l in Accounting.Ledgers(true)) _ledger.Items.Add(new Item(l.Id, l.Name));
                SelectLedger(keep);
            }

            if (_product != null)
            {
                long keep = ProductId;
                _product.Items.Clear();
                foreach (DataRow dr in App.Db.Query("SELECT id, code || ' - ' || name AS n FROM products ORDER BY name").Rows)
                    _product.Items.Add(new Item((long)dr["id"], (string)dr["n"]));
                SelectProduct(keep);
            }
            if (_cat != null)
            {
                string keep = Category;
                _cat.Items.Clear(); _cat.Items.Add("All");
                foreach (var c in ProductService.Categories()) _cat.Items.Add(c);
                // A kept category that no longer exists falls back to "All".
                _cat.SelectedItem = keep != null && _cat.Items.Contains(keep) ? keep : "All";
            }

            // Set before the run check so that later calls keep selections instead of resetting
            // dates.
            _init = true;
            // Never auto-run a report that has no party yet: it would show the "pick one" error every
            // time the user returns to the menu. Wait for an explicit Show.
            if ((Has(ReportFilters.PartyRequired) && PartyId == 0) || (Has(ReportFilters.Ledger) && LedgerId == 0) || (Has(ReportFilters.Product) && ProductId == 0))
            {
                // The grid and _data are cleared, so an earlier result cannot be exported or
                // drilled while the required choice is missing.
                _grid.DataSource = null;
                _data = null;
                _note.Text = Has(ReportFilters.Ledger) ? "  Select a ledger and press Show."
                    : Has(ReportFilters.Product) ? "  Select a product and press Show." : "  Select a party and press Show.";
            }
            else RunReport();
        }

        private void ApplyFy()
        {
            // Nothing changes when no year is selected.
            var f = Fy;
            if (f == null) return;
            _from.Value = f.Start;
            // For an as-on report in the current year, To becomes today; otherwise it is the
            // year's end, and From is always the start.
            _to.Value = Has(ReportFilters.AsOn) && f.Contains(DateTime.Today) ? DateTime.Today : f.End;
        }

        private ReportData Run()
        {
            // All checks run before the factory, so _build is never called with an inverted range
            // or a missing required choice.
            if (Has(ReportFilters.Range) && From > To) throw new BizException("'From' date is after 'To' date.");
            if (Has(ReportFilters.PartyRequired) && PartyId == 0) throw new BizException("Please select a party.");
            if (Has(ReportFilters.Ledger) && LedgerId == 0) throw new BizException("Please select a ledger.");
            if (Has(ReportFilters.Product) && ProductId == 0) throw new BizException("Please select a product.");
            return _build(this);
        }

        public void RunReport()
        {
            Ui.Try(() =>
            {
                // The finally block restores the cursor even if Run throws, and _data keeps its
                // previous value when Run fails.
                Cursor = System.Windows.Forms.Cursors.WaitCursor;
                try
                {
                    _data = Run();
                    Fill();
                }
                finally { Cursor = System.Windows.Forms.Cursors.Default; }
            });
        }

        private void Fill()
        {
            var dt = new DataTable();
            // Every column is a string, because values are formatted here rather than by the grid.
            for (int i = 0; i < _data.Columns.Count; i++) dt.Columns.Add("c" + i, typeof(string));
            foreach (var row in _data.Rows)
            {
                var vals = new object[_data.Columns.Count];
                for (int i = 0; i < vals.Length; i++)
                {
                    // Rows shorter than the column list are padded with null for the missing
                    // cells.
                    var v = i < row.Values.Length ? row.Values[i] : null;
                    // Only numeric values use the column's Kind; text such as "Opening" in a
                    // numeric column is formatted as Text.
                    bool num = v is double || v is long || v is int;
                    vals[i] = ReportData.Fmt(v, num
                        ? _data.Columns[i].Kind : ColKind.Text);
                }
                dt.Rows.Add(vals);
            }
            _grid.DataSource = dt;
            // The grid generates columns from the table, so headers, widths and alignment are
            // applied after binding, by index.
            for (int i = 0; i < _data.Columns.Count && i < _grid.Columns.Count; i++)
            {
                var col = _grid.Columns[i];
                col.HeaderText = _data.Columns[i].Header;
                // A weight of 1.5 becomes a FillWeight of 150, relative to the other columns.
                col.FillWeight = _data.Columns[i].Weight * 100f;
                col.SortMode = DataGridViewColumnSortMode.NotSortable;
                if (_data.Columns[i].RightAligned)
                { col.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight;
                  col.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight; }
            }
            // When the report gives no footer note, its info lines are joined on one line instead.
            string info = string.Join("     ", _data.InfoLines.ToArray());
            _note.Text = "  " + (_data.FooterNote ?? info).Replace("\n", "   ");
            // Only a footer note that begins with "WARNING" is shown in the danger colour.
            _note.ForeColor = (_data.FooterNote ?? "").StartsWith("WARNING") ? Ui.Danger : Ui.Muted;
        }

        private void Format(object s, DataGridViewCellFormattingEventArgs e)
        {
            // Called for every painted cell; cells outside the current data are left unstyled.
            if (_data == null || e.RowIndex < 0 || e.RowIndex >= _data.Rows.Count) return;
            var k = _data.Rows[e.RowIndex].Kind;
            if (k == RowKind.Total) { e.CellStyle.Font = Ui.Bold; e.CellStyle.BackColor = Color.FromArgb(226, 232, 240); }
            else if (k == RowKind.Subtotal) { e.CellStyle.Font = Ui.Bold; e.CellStyle.BackColor = Color.FromArgb(241, 245, 249); }
            else if (k == RowKind.Heading) { e.CellStyle.Font = Ui.Bold; e.CellStyle.ForeColor = Color.FromArgb(28, 41, 112); }
            else if (k == RowKind.Alert) e.CellStyle.Font = Ui.Bold;
            // Runs after the row-kind styling, so "CANCELLED" anywhere in a cell turns it red,
            // even on a heading row.
            if (Convert.ToString(e.Value).Contains("CANCELLED")) e.CellStyle.ForeColor = Ui.Danger;
        }

        private void Drill(int row)
        {
            // Rows without a Tag, such as totals and headings, are not drillable.
            if (_drill == null || _data == null || row < 0 || row >= _data.Rows.Count || _data.Rows[row].Tag == null) return;
            _drill(this, _data.Rows[row]);
            RunReport();                      // values may have changed if the record was edited
        }

        // Open the invoice behind a row under its own fiscal year. Returns open in the return form.
        public static void OpenInvoice(IWin32Window owner, long invoiceId)
        {
            // The row's fiscal year and type are read first; an unknown id returns without opening
            // anything.
            var dt = App.Db.Query("SELECT inv_type, fy_id FROM invoices WHERE id=?", invoiceId);
            if (dt.Rows.Count == 0) return;
            // The session year is switched to the invoice's year for the dialog, and the finally
            // block restores it even if the form throws.
            var keep = App.Session.Fy;
            App.Session.Fy = FiscalYearService.Get((long)dt.Rows[0]["fy_id"]);
            var t = (string)dt.Rows[0]["inv_type"];
            try
            {
                // Invoice types "SR" and "PR" open in the return form; all other types open in the
                // invoice form, read-only flag taken from whether the year is closed.
                if (t == "SR" || t == "PR")
                    using (var f = new ReturnForm(t, invoiceId, App.Session.Fy.Closed)) f.ShowDialog(owner);
                else
                    using (var f = new InvoiceForm(t, invoiceId, App.Session.Fy.Closed)) f.ShowDialog(owner);
            }
            finally { App.Session.Fy = keep; }
        }

        // Open the voucher the row belongs to. Invoiced rows and cancellations open the invoice instead.
        public static void OpenVoucher(IWin32Window owner, long voucherId)
        {
            // An unknown voucher id returns quietly.
            var v = VoucherService.Load(voucherId);
            if (v == null) return;
            // InvoiceId is checked before CancelOf, so a voucher with both opens its own invoice.
            if (v.InvoiceId.HasValue) { OpenInvoice(owner, v.InvoiceId.Value); return; }
            if (v.CancelOf.HasValue) { OpenInvoice(owner, v.CancelOf.Value); return; }
            // As in OpenInvoice, the session year is switched only while the dialog is open.
            var keep = App.Session.Fy;
            App.Session.Fy = FiscalYearService.Get(v.FyId);
            try { using (var f = new VoucherForm(voucherId, v.Type)) f.ShowDialog(owner); }
            finally { App.Session.Fy = keep; }
        }
    }
}

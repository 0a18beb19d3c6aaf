/*
 * Records a return note against one original bill and keeps its totals current while quantities
 * are typed. The constructor loads the saved note or starts a new one, builds the screen and fills
 * the bill list. It then calls LoadReturn, which selects the referenced bill and has LoadLines
 * fill the grid with that bill's returnable lines. A typed quantity is turned into a number,
 * checked against what is left on the line, then priced by RecalcRow and summed by RecalcTotals.
 * The shared _loading flag tells the change handlers to stand aside while code, not the user, is
 * filling controls. Save copies the screen into _inv through Collect, keeping only item id and
 * quantity per line, and hands it to InvoiceService.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Globalization;
using System.Windows.Forms;
using Zenretra.Core;
using Zenretra.Reports;

namespace Zenretra.UI
{
    /// <summary>Sales Return (Credit Note) / Purchase Return (Debit Note) – partial or full.
    /// Pick the original bill; the lines left on it come up with their remaining quantity.</summary>
    public class ReturnForm : Form
    {
        /// <summary>
        /// Only "SR" makes this a sales return (see IsSales); any other value is treated as a
        /// purchase return.
        /// </summary>
        private readonly string _type;
        private readonly bool _readOnly;

        /// <summary>
        /// The note being shown; Collect overwrites its header fields and replaces its lines just
        /// before saving.
        /// </summary>
        private Invoice _inv;
        private TextBox _no, _reason;
        private NepDateBox _date;
        private ComboBox _bill;
        private ComboBox _mode;
        private ComboBox _bank;
        private DataGridView _grid;
        private Label _billInfo;
        private Label _gross, _discount, _taxable, _vatAmt, _grand, _words;
        /// <summary>
        /// Id of the bill whose lines fill the grid; 0 until LoadLines runs, and BillChosen
        /// compares against it to skip reloading the same bill.
        /// </summary>
        private long _billId;
        /// <summary>
        /// True while code is filling controls, so CellValueChanged and the bill combo's
        /// SelectedIndexChanged do not recalculate or treat the change as a user's pick.
        /// </summary>
        private bool _loading;
        /// <summary>
        /// Set after a successful save so FormClosing does not ask about unsaved quantities.
        /// </summary>
        private bool _skipConfirm;
        /// <summary>
        /// Total return quantity when the form was first shown; FormClosing compares against it to
        /// tell whether an existing note's quantities were changed.
        /// </summary>
        private double _openQty;
        private Button _saveBtn;

        public ReturnForm(string type, long id, bool readOnly)
        {
            _type = type;
            _inv = id > 0 ? InvoiceService.Load(id) : NewReturn();
            // A cancelled note always opens read only, whatever the caller asked for.
            readOnly = readOnly || _inv.Cancelled;
            _readOnly = readOnly;

            // For example a new sales return gets "New Sales Return (Credit Note)   [FY …]", and a
            // saved one also shows " - " and its number.
            Text = (id == 0 ? "New " : _inv.Cancelled ? "CANCELLED " : readOnly ? "View " : "Edit ") + (IsSales ? "Sales Return (Credit Note)"
                : "Purchase Return (Debit Note)") + (id > 0 ? " - " + _inv.No : "") + "   [FY " + App.Session.Fy.Name + "]";
            Font = Ui.Body; BackColor = Ui.Bg; StartPosition = FormStartPosition.CenterParent;
            Size = new Size(Ui.S(1180), Ui.S(700)); MinimumSize = new Size(Ui.S(940), Ui.S(580));
            // The maximized size is limited to the working area of the screen under the cursor, so
            // the window opens on that monitor without covering its taskbar.
            WindowState = FormWindowState.Maximized; MaximizedBounds = Screen.FromPoint(Cursor.Position).WorkingArea; ShowInTaskbar = false; KeyPreview = true;
            Padding = new Padding(Ui.S(10), Ui.S(10), Ui.S(10), Ui.S(26));

            // ----- top: which bill, the number, the miti, the reason, the money -----
            var top = new TableLayoutPanel { Dock = DockStyle.Top, AutoSize = true, ColumnCount = 6, BackColor = Color.White, Padding = new Padding(Ui.S(10), Ui.S(6), Ui.S(10), Ui.S(4)) };
            _no = Ui.Txt(140); _no.Font = Ui.F(10.5f, FontStyle.Bold);
            _date = new NepDateBox(true);
            _bill = Ui.Combo(470, true);
            _mode = Ui.Combo(220); _bank = Ui.Combo(200);
            _reason = Ui.Txt(470);

            top.Controls.Add(Ui.Lbl(IsSales ? "Against sales bill" : "Against purchase bill", null, Ui.Muted));
            top.Controls.Add(_bill);
            top.Controls.Add(Ui.Lbl(NoteName + " No", null, Ui.Muted));
            top.Controls.Add(_no);
            top.Controls.Add(Ui.Lbl("Miti (BS / AD)", null, Ui.Muted));
            top.Controls.Add(_date);
            top.Controls.Add(Ui.Lbl("Reason for return", null, Ui.Muted));
            top.Controls.Add(_reason);
            top.Controls.Add(Ui.Lbl("Money", null, Ui.Muted));
            top.Controls.Add(_mode);
            top.Controls.Add(Ui.Lbl("Bank A/c", null, Ui.Muted));
            top.Controls.Add(_bank);

            _billInfo = new Label { Dock = DockStyle.Top, Height = Ui.S(26), BackColor = Color.White, ForeColor = Ui.Muted,
                Padding = new Padding(Ui.S(14), Ui.S(4), 0, 0), Font = Ui.F(9.5f), UseMnemonic = false };

            // ----- the lines -----
            _grid = Ui.Grid();
            _grid.ReadOnly = false;       // only the return-qty column can be typed into
            _grid.AutoGenerateColumns = false;
            _grid.SelectionMode = DataGridViewSelectionMode.CellSelect;
            // EditOnEnter starts editing as soon as a quantity cell is entered, so typing replaces
            // the value without pressing F2 first.
            _grid.EditMode = DataGridViewEditMode.EditOnEnter;

            // Holds the bill line's item id, which Collect sends back as RefItemId; it is never
            // shown.
            Col("item", "item", 10, null).Visible = false;
            Col("product", "Product", 260, null);
            Col("batch", "Batch", 85, null);
            Col("billed", IsSales ? "Sold" : "Purchased", 70, "#,##0.###");
            Col("returned", "Already Returned", 80, "#,##0.###");
            Col("left", "Can Return", 75, "#,##0.###");
            var qc = Col("qty", "Return Qty", 85, "#,##0.###");
            // Every column built by Col is read only, so this is the only cell a user can edit,
            // and only when the form is editable.
            qc.ReadOnly = readOnly;
            qc.DefaultCellStyle.BackColor = readOnly ? Color.White : Color.FromArgb(255, 251, 230);
            qc.DefaultCellStyle.SelectionBackColor = Color.FromArgb(254, 240, 190);
            qc.DefaultCellStyle.Font = Ui.Bold;
            Col("unit", "Unit", 45, null);
            Col("rate", "Rate", 80, "#,##0.00");
            Col("disc", "Disc.", 65, "#,##0.00");
            Col("taxable", "Taxable", 90, "#,##0.00");
            Col("vatp", "VAT%", 45, "0.##");
            Col("vat", "VAT", 75, "#,##0.00");
            Col("total", "Total", 95, "#,##0.00");
            // hidden working columns: the bill's discount and VAT rate for the line
            Col("billdisc", "bd", 10, null).Visible = false;
            Col("vr", "vr", 10, null).Visible = false;

            // A blank entry is let through because CellParsing turns it into 0. Text that is not a
            // number, or is negative, is rejected. Anything above the line's "Can Return" value
            // plus a 1e-7 tolerance is also rejected; for example, with 2.5 left, typing 2.6 warns
            // "Only 2.5 can be returned" and keeps the cell in edit.
            _grid.CellValidating += delegate(object s, DataGridViewCellValidatingEventArgs e)
            {
                if (_grid.Columns[e.ColumnIndex].Name != "qty") return;
                string v = Convert.ToString(e.FormattedValue).Trim();
                if (v == "") return;
                double q;
                // Invariant culture with NumberStyles.Any accepts a comma thousands separator, so
                // "1,000" parses as 1000.
                if (!double.TryParse(v, NumberStyles.Any, CultureInfo.InvariantCulture, out q) || q < 0)
                { Ui.Warn("Enter a quantity (0 or more)."); e.Cancel = true; return; }
                double left = Num(_grid.Rows[e.RowIndex].Cells["left"].Value);
                if (q > left + 1e-7)
                { Ui.Warn("Only " + left.ToString("#,##0.###") + " can be returned for this line."); e.Cancel = true; }
            };
            // Only a committed quantity change recalculates; during programmatic fills, LoadLines
            // and SetAll price each row themselves and total once at the end.
            _grid.CellValueChanged += delegate(object s, DataGridViewCellEventArgs e)
            {
                if (_loading || e.RowIndex < 0) return;
                if (_grid.Columns[e.ColumnIndex].Name == "qty") { RecalcRow(_grid.Rows[e.RowIndex]); RecalcTotals(); }
            };
            // Stores the quantity as a double instead of text, and stores a blank as 0 so the row
            // prices as nothing returned.
            _grid.CellParsing += delegate(object s, DataGridViewCellParsingEventArgs e)
            {
                if (_grid.Columns[e.ColumnIndex].Name != "qty") return;
                double q; string t = Convert.ToString(e.Value).Trim();
                e.Value = t == "" ? 0d : (double.TryParse(t, NumberStyles.Any, CultureInfo.InvariantCulture, out q) ? q : e.Value);
                e.ParsingApplied = true;
            };
            // Clicking or tabbing into any other cell jumps to the same row's quantity cell. The
            // move is posted with BeginInvoke because setting CurrentCell from inside CellEnter
            // raises a reentrant-call error; the catch covers a row removed in the meantime.
            _grid.CellEnter += delegate(object s, DataGridViewCellEventArgs e)
            {
                if (_readOnly || e.ColumnIndex < 0 || _grid.Columns[e.ColumnIndex].Name == "qty" || e.RowIndex < 0 || !IsHandleCreated) return;
                BeginInvoke(new Action(delegate { try { _grid.CurrentCell = _grid.Rows[e.RowIndex].Cells["qty"]; } catch { } }));
            };
            _grid.KeyDown += delegate(object s, KeyEventArgs e)
            {
                // Enter moves to the next row's quantity cell; on the last row it moves to Save,
                // which is null on a read-only form, so nothing happens there.
                if (e.KeyCode == Keys.Return)
                {
                    e.Handled = true;
                    int row = _grid.CurrentCell == null ? -1 : _grid.CurrentCell.RowIndex;
                    if (row >= 0 && row < _grid.Rows.Count - 1) _grid.CurrentCell = _grid.Rows[row + 1].Cells["qty"];
                    else if (_saveBtn != null) _saveBtn.Focus();
                }
            };


            var tools = new FlowLayoutPanel { Dock = DockStyle.Top, AutoSize = true, BackColor = Color.White, Padding = new Padding(Ui.S(6), Ui.S(4), Ui.S(6), Ui.S(2)) };
            // Both buttons call SetAll, which fills every row with its remaining quantity or sets
            // every row to zero.
            if (!readOnly)
            {
                tools.Controls.Add(Ui.Btn("Return All (full bill)", Ui.BtnKind.Secondary, delegate { SetAll(true); }, 0));
                tools.Controls.Add(Ui.Btn("Clear Quantities", Ui.BtnKind.Secondary, delegate { SetAll(false); }, 0));
            }
            tools.Controls.Add(Ui.Lbl("   Enter the quantity returned in the yellow column. Partial or full return; rate, VAT and discount come from the bill.", Ui.F(9.5f), Ui.Muted));

            var gridWrap = new Panel { Dock = DockStyle.Fill, BackColor = Color.White, Padding = new Padding(Ui.S(8), Ui.S(4), Ui.S(8), Ui.S(4)) };
            var hint = new Label { Dock = DockStyle.Bottom, Height = Ui.S(24), ForeColor = Color.FromArgb(28, 41, 112), BackColor = Color.FromArgb(238, 241, 255), Font = Ui.F(9f), TextAlign = ContentAlignment.MiddleLeft,
                Text = readOnly ? "  Read only." : "  Enter: next line    Ctrl+S: save    Ctrl+P: print    Esc: close" };
            gridWrap.Controls.Add(_grid);
            gridWrap.Controls.Add(tools);
            gridWrap.Controls.Add(hint);

            // ----- bottom: totals, words, buttons -----
            var bottom = new Panel { Dock = DockStyle.Bottom, Height = Ui.S(160), BackColor = Ui.Bg, Padding = new Padding(0, Ui.S(6), 0, 0) };
            var totals = new TableLayoutPanel { Dock = DockStyle.Right, Width = Ui.S(400), ColumnCount = 2, BackColor = Color.White, Padding = new Padding(Ui.S(14), Ui.S(4), Ui.S(14), Ui.S(4)) };
            totals.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 50f)); totals.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 50f));
            _gross = TotalRow(totals, "Gross Amount", false);
            _discount = TotalRow(totals, "Less: Discount", false);
            _taxable = TotalRow(totals, "Taxable / Non-taxable", false);
            _vatAmt = TotalRow(totals, "VAT 13%", false);
            _grand = TotalRow(totals, IsSales ? "Total Credit" : "Total Debit", true);

            var sum = new Panel { Dock = DockStyle.Fill, BackColor = Ui.Bg };
            _words = new Label { Dock = DockStyle.Top, Height = Ui.S(44), ForeColor = Ui.Muted, Font = Ui.F(9.5f, FontStyle.Italic), Padding = new Padding(0, Ui.S(4), Ui.S(10), 0) };
            var actions = new FlowLayoutPanel { Dock = DockStyle.Bottom, AutoSize = true, Padding = new Padding(0, 0, 0, Ui.S(6)) };
            if (!readOnly)
            {
                _saveBtn = Ui.Btn("Save  (Ctrl+S)", Ui.BtnKind.Primary, delegate(object s, EventArgs e) { Save(); });
                actions.Controls.Add(_saveBtn);
            }
            actions.Controls.Add(Ui.Btn("Print  (Ctrl+P)", Ui.BtnKind.Secondary, delegate { PrintThis(); }));
            actions.Controls.Add(Ui.Btn("Close", Ui.BtnKind.Secondary, delegate { Close(); }));
            sum.Controls.Add(actions);
            sum.Controls.Add(_words);
            bottom.Controls.Add(sum);
            bottom.Controls.Add(totals);

            // Docked controls are laid out from the last added, so top takes the outer top edge,
            // _billInfo sits under it and bottom takes the lower edge; BringToFront makes gridWrap
            // dock last so its Fill gets the space left over.
            Controls.Add(gridWrap);
            Controls.Add(bottom);
            Controls.Add(_billInfo);
            Controls.Add(top);
            gridWrap.BringToFront();

            // money choices
            _mode.Items.Add(new Item(0, "Adjust in party account"));
            _mode.Items.Add(new Item(1, IsSales ? "Cash refund (paid)" : "Cash refund (received)"));
            _mode.Items.Add(new Item(2, IsSales ? "Bank refund (paid)" : "Bank refund (received)"));
            // Offers only active ledgers in the account group whose system key is 'BANKG', sorted
            // by name.
            foreach (DataRow b in App.Db.Query("SELECT l.id, l.name FROM ledgers l JOIN account_groups g ON g.id=l.group_id WHERE g.system_key='BANKG' AND l.active=1 ORDER BY l.name").Rows)
                _bank.Items.Add(new Item((long)b["id"], (string)b["name"]));
            // The bank picker is usable only for a bank refund on an editable form, and the first
            // bank is preselected when none is chosen.
            _mode.SelectedIndexChanged += delegate { _bank.Enabled = !_readOnly && _mode.SelectedIndex == 2; if (_bank.Enabled && _bank.SelectedIndex < 0 && _bank.Items.Count > 0) _bank.SelectedIndex = 0; };

            // load bills
            LoadBills();
            // A user's pick raises SelectionChangeCommitted; SelectedIndexChanged catches other
            // selection changes, ignoring those made under _loading or those that keep the current
            // bill.
            _bill.SelectionChangeCommitted += delegate { BillChosen(); };
            _bill.SelectedIndexChanged += delegate { if (!_loading && _bill.SelectedItem is Item && ((Item)_bill.SelectedItem).Id != _billId) BillChosen(); };
            // Runs after LoadBills so the note's referenced bill is already in the list to be
            // selected.
            LoadReturn();
            if (readOnly || id > 0) _bill.Enabled = false;   // the original bill is fixed once saved
            if (readOnly)
            {
                foreach (Control c in new Control[] { _no, _date, _reason, _mode, _bank }) c.Enabled = false;
                if (App.Session.Fy.Closed) Text += "  (fiscal year closed - read only)";
            }

            KeyDown += OnKey;
            FormClosing += delegate(object s, FormClosingEventArgs e)
            {
                if (_readOnly || DialogResult == DialogResult.OK || _skipConfirm || IdleLock.SigningOut) return;
                // Asks only when some quantity is entered and either the note is new or its total
                // quantity differs from the total captured at Shown.
                if (TotalQty() > 0) { if ((_inv.Id == 0 || Math.Abs(TotalQty() - _openQty) > 1e-9) && !Ui.Confirm("Close without saving this " + NoteName.ToLower() + "?")) e.Cancel = true; }
            };
            // Captured at Shown, after LoadLines has put a saved note's quantities into the grid,
            // so those count as unchanged.
            Shown += delegate { _openQty = TotalQty(); if (!_readOnly) { if (_inv.Id == 0) _bill.Focus(); else FocusQty(); } };
            if (_inv.Cancelled) { Controls.Add(new Label { Dock = DockStyle.Top, Height = Ui.S(34), Text = "   " + InvoiceEdit.CancelledText(_inv), Font = Ui.F(10.5f, FontStyle.Bold), ForeColor = Color.White, BackColor = Ui.Danger, TextAlign = ContentAlignment.MiddleLeft, UseMnemonic = false }); }
        }

        private bool IsSales { get { return _type == "SR"; } }
        private string NoteName { get { return IsSales ? "Credit Note" : "Debit Note"; } }

        /// <summary>
        /// Every column starts read only and unsortable; width becomes a fill weight, and the
        /// minimum width is that width capped at 60 before scaling. A format string also
        /// right-aligns the cells and header.
        /// </summary>
        private DataGridViewColumn Col(string name, string header, int width, string fmt)
        {
            var c = new DataGridViewTextBoxColumn { Name = name, HeaderText = header, ReadOnly = true, FillWeight = width, MinimumWidth = Ui.S(Math.Min(width, 60)), SortMode = DataGridViewColumnSortMode.NotSortable };
            if (fmt != null) { c.DefaultCellStyle.Format = fmt; c.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight; c.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight; }
            _grid.Columns.Add(c);
            return c;
        }
        /// <summary>
        /// Adds a caption and a value label as one row of the two-column table and returns the
        /// value label for RecalcTotals to write into; big is used for the grand total.
        /// </summary>
        private static Label TotalRow(TableLayoutPanel t, string label, bool big)
        {
            Font f = big ? Ui.F(14f, FontStyle.Bold) : Ui.F(10f);
            t.Controls.Add(new Label { Text = label, AutoSize = true, Font = f, ForeColor = big ? Ui.Text : Ui.Muted, Margin = new Padding(0, Ui.S(4), 0, Ui.S(1)), UseMnemonic = false });
            var v = new Label { Text = "0.00", Dock = DockStyle.Fill, TextAlign = ContentAlignment.MiddleRight, Font = f, ForeColor = big ? Ui.Accent : Ui.Text };
            t.Controls.Add(v);
            return v;
        }
        /// <summary>
        /// Reads a cell as a number; null, DBNull or text that will not parse gives 0. Converting
        /// with the invariant culture lets a stored double round-trip through text.
        /// </summary>
        private static double Num(object o) { double d; return o == null || o is DBNull ? 0 : (double.TryParse(Convert.ToString(o, CultureInfo.InvariantCulture), NumberStyles.Any, CultureInfo.InvariantCulture, out d) ? d : 0); }

        /// <summary>
        /// The date is today when today falls in the session's fiscal year, otherwise the year's
        /// last day; "Credit" makes the money choice start at "Adjust in party account".
        /// </summary>
        private Invoice NewReturn()
        {
            var r = new Invoice { Type = _type, FyId = App.Session.Fy.Id, PaymentMode = "Credit" };
            r.No = InvoiceService.NextReturnNo(_type, r.FyId);
            r.Date = App.Session.Fy.Contains(DateTime.Today) ? DateTime.Today : App.Session.Fy.End;
            return r;
        }

        // ============================ BILLS ============================

        private void LoadBills()
        {
            // Set while the list is rebuilt so the bill combo's SelectedIndexChanged does not
            // react to the item changes.
            _loading = true;
            _bill.Items.Clear();
            foreach (DataRow r in InvoiceService.ReturnableBills(_type, "").Rows)
                _bill.Items.Add(new Item(Convert.ToInt64(r["id"]), BillText(r)));
            // if editing an existing return whose bill is no longer in the list (say a later return used it up), add it
            if (_inv.RefInvoiceId.HasValue && !ContainsBill(_inv.RefInvoiceId.Value))
            {
                // Columns are aliased to the names BillText reads.
                var old = App.Db.Query("SELECT i.id, i.inv_no AS [Bill No], i.inv_date AS AD, p.name AS Party, i.grand_total AS Amount, f.name AS FY\n                    FROM invoices i JOIN parties p ON p.id=i.party_id JOIN fiscal_years f ON f.id=i.fy_id WHERE i.id=?", _inv.RefInvoiceId.Value);
                if (old.Rows.Count > 0) _bill.Items.Insert(0, new Item(_inv.RefInvoiceId.Value, BillText(old.Rows[0])));
            }
            _loading = false;
        }
        private bool ContainsBill(long id) { foreach (Item i in _bill.Items) if (i.Id == id) return true; return false; }
        /// <summary>
        /// Needs the columns "Bill No", "AD", "Party", "Amount" and "FY"; the date is shown in BS
        /// through NepaliDate.ToBS.
        /// </summary>
        private static string BillText(DataRow r)
        {
            return r["Bill No"] + "   ·   " + NepaliDate.ToBS(r["AD"]) + "   ·   " + r["Party"] + "   ·   Rs " + Ui.N(Convert.ToDouble(r["Amount"])) + "   ·   FY " + r["FY"];
        }

        private void LoadReturn()
        {
            _loading = true;
            _no.Text = _inv.No;
            _date.Value = _inv.Date;
            _reason.Text = _inv.Remarks ?? "";
            // Any stored mode other than "Cash" or "Bank" shows as the party-account choice.
            _mode.SelectedIndex = _inv.PaymentMode == "Cash" ? 1 : _inv.PaymentMode == "Bank" ? 2 : 0;
            _bank.Enabled = !_readOnly && _mode.SelectedIndex == 2;
            // The bank is matched by id; a ledger no longer in the list leaves the picker empty.
            if (_inv.BankLedgerId.HasValue) foreach (Item i in _bank.Items) if (i.Id == _inv.BankLedgerId.Value) _bank.SelectedItem = i;
            _loading = false;
            if (_inv.RefInvoiceId.HasValue)
            {
                // Selected under _loading so SelectedIndexChanged does not call BillChosen and its
                // confirm prompt; the lines are loaded directly below.
                foreach (Item i in _bill.Items) if (i.Id == _inv.RefInvoiceId.Value) { _loading = true; _bill.SelectedItem = i; _loading = false; }
                LoadLines(_inv.RefInvoiceId.Value);
            }
            else RecalcTotals();
        }

        /// <summary>
        /// Reloads the grid for a newly picked bill. If quantities were entered and the user
        /// declines, the previous bill is reselected under _loading so the grid stays as it was.
        /// </summary>
        private void BillChosen()
        {
            var sel = _bill.SelectedItem as Item;
            if (sel == null || sel.Id == _billId) return;
            if (TotalQty() > 0 && !Ui.Confirm("Change the bill? The quantities entered will be cleared."))
            { foreach (Item i in _bill.Items) if (i.Id == _billId) { _loading = true; _bill.SelectedItem = i; _loading = false; } return; }
            LoadLines(sel.Id);
            // Clears the text highlight the combo leaves after a selection.
            _bill.SelectionLength = 0; _bill.SelectionStart = 0;
            FocusQty();
        }

        /// <summary>
        /// Replaces the grid with the given bill's returnable lines and fills the bill summary line
        /// above it.
        /// </summary>
        private void LoadLines(long billId)
        {
            _loading = true;
            _billId = billId;
            _grid.Rows.Clear();
            DataTable b = App.Db.Query("SELECT i.inv_no, i.inv_date, i.grand_total, i.payment_mode, p.name, COALESCE(p.pan,'') AS pan, p.party_kind, f.name AS fy\n                FROM invoices i JOIN parties p ON p.id=i.party_id JOIN fiscal_years f ON f.id=i.fy_id WHERE i.id=?", billId);
            if (b.Rows.Count > 0)
            {
                DataRow br = b.Rows[0];
                _billInfo.Text = (IsSales ? "Customer: " : "Supplier: ") + br["name"] + ((string)br["pan"] != "" ? "    PAN: " + br["pan"] : "") + "    Bill " + br["inv_no"] + " dated " + NepaliDate.ToBS(br["inv_date"]) + " BS (FY " + br["fy"] + ")    Bill amount Rs " + Ui.N(Convert.ToDouble(br["grand_total"])) + "    Paid by: " + br["payment_mode"];
                // Only for a new note, so a saved note's money choice is never overridden.
                if ((string)br["party_kind"] == "CashSales" && _inv.Id == 0) _mode.SelectedIndex = 1; // cash customers default to a cash refund
            }

            // quantities already on this return (when re-editing it)
            Dictionary<long, double> already = new Dictionary<long, double>();
            foreach (InvoiceLine l in _inv.Lines)
                if (l.RefItemId.HasValue) already[l.RefItemId.Value] = l.Qty;
            // Passes this note's own id, which is 0 for a new note.
            DataTable lines = InvoiceService.ReturnableLines(billId, _inv.Id);
            foreach (DataRow l in lines.Rows)
            {
                long itemId = Convert.ToInt64(l["item_id"]);
                double preset;
                already.TryGetValue(itemId, out preset);   // nonzero only while re-editing a return
                int i = _grid.Rows.Add();
                var g = _grid.Rows[i];
                g.Cells["item"].Value = itemId;
                g.Cells["product"].Value = l["Product"];
                g.Cells["batch"].Value = l["Batch"];
                g.Cells["billed"].Value = Convert.ToDouble(l["Qty"]);
                g.Cells["returned"].Value = Convert.ToDouble(l["Returned"]);
                g.Cells["left"].Value = Convert.ToDouble(l["Remaining"]);
                g.Cells["qty"].Value = preset;
                g.Cells["unit"].Value = l["Unit"];
                g.Cells["rate"].Value = Convert.ToDouble(l["Rate"]);
                g.Cells["billdisc"].Value = Convert.ToDouble(l["Discount"]);
                g.Cells["vr"].Value = Convert.ToDouble(l["VatRate"]);
                g.Cells["vatp"].Value = Convert.ToDouble(l["VatRate"]);
                // A line with nothing left is locked and greyed; the others get the yellow entry
                // colour unless the form is read only.
                if (Convert.ToDouble(l["Remaining"]) <= 1e-7) { g.Cells["qty"].ReadOnly = true; g.DefaultCellStyle.ForeColor = Ui.Muted; }   // already fully returned
                else if (!_readOnly) g.Cells["qty"].Style.BackColor = Color.FromArgb(255, 251, 230);
                RecalcRow(g);
            }
            _loading = false;
            RecalcTotals();
        }

        // ============================ ARITHMETIC ============================

        private void RecalcRow(DataGridViewRow row)
        {
            double qty = Num(row.Cells["qty"].Value), billed = Num(row.Cells["billed"].Value), returned = Num(row.Cells["returned"].Value), left = Num(row.Cells["left"].Value);
            double rate = Num(row.Cells["rate"].Value), billDiscount = Num(row.Cells["billdisc"].Value), vr = Num(row.Cells["vr"].Value);
            // total discount still on this return = whatever of the bill's discount isn't already returned = left/billed of it
            double discTotal = billed > 0 ? App.R2(billDiscount - App.R2(billDiscount * returned / billed)) : 0;
            // No quantity or a zero billed quantity means no discount; returning exactly what is
            // left takes all of discTotal, otherwise the share is pro rata and capped at
            // discTotal.
            double disc = qty <= 0 || billed <= 0 ? 0 : Math.Abs(qty - left) < 1e-7 ? discTotal : Math.Min(discTotal, App.R2(billDiscount * qty / billed));
            double taxable = App.R2(App.R2(qty * rate) - disc);
            double vat = App.R2(taxable * vr / 100);
            row.Cells["disc"].Value = disc;
            row.Cells["taxable"].Value = taxable;
            row.Cells["vat"].Value = vat;
            row.Cells["total"].Value = App.R2(taxable + vat);
        }
        /// <summary>
        /// Sums only rows with a positive quantity. Taxable is shown as the VAT-bearing part over
        /// the part with a 0 VAT rate; for example, 120 at 13% and 50 at 0% shows 120 / 50. The
        /// grand total is taxable plus VAT and is written out in words only when above zero.
        /// </summary>
        private void RecalcTotals()
        {
            double gross = 0, discount = 0, taxable = 0, vat = 0, zeroTaxable = 0;
            foreach (DataGridViewRow r in _grid.Rows)
            {
                double qty = Num(r.Cells["qty"].Value);
                if (qty <= 0) continue;
                gross += App.R2(qty * Num(r.Cells["rate"].Value));
                discount += Num(r.Cells["disc"].Value);
                taxable += Num(r.Cells["taxable"].Value);
                vat += Num(r.Cells["vat"].Value);
                if (Num(r.Cells["vr"].Value) == 0) zeroTaxable += Num(r.Cells["taxable"].Value);
            }
            _gross.Text = Ui.N(gross);
            _discount.Text = Ui.N(discount);
            _taxable.Text = Ui.N(taxable - zeroTaxable) + " / " + Ui.N(zeroTaxable);
            _vatAmt.Text = Ui.N(vat);
            double grand = App.R2(taxable + vat);
            _grand.Text = "Rs " + Ui.N(grand);
            _words.Text = grand > 0 ? ReportBuilder.AmountInWords(grand) : "";
        }
        /// <summary>
        /// Used to decide whether to confirm a bill change, whether to confirm on close, and which
        /// print branch to take.
        /// </summary>
        private double TotalQty() { double q = 0; foreach (DataGridViewRow r in _grid.Rows) q += Num(r.Cells["qty"].Value); return q; }

        private void SetAll(bool full)
        {
            // Ends any open edit first so a half-typed value is committed before being
            // overwritten.
            if (_grid.IsCurrentCellInEditMode) _grid.EndEdit();
            _loading = true;
            // Full sets each row to its "Can Return" value, which is 0 on fully returned lines;
            // _loading keeps CellValueChanged from pricing each change, so totals are computed
            // once after the loop.
            foreach (DataGridViewRow r in _grid.Rows) { r.Cells["qty"].Value = full ? Num(r.Cells["left"].Value) : 0; RecalcRow(r); }
            _loading = false;
            RecalcTotals();
        }

        /// <summary>
        /// Puts the cursor on the first row whose quantity can be edited; with no such row the
        /// focus is left where it is.
        /// </summary>
        private void FocusQty()
        {
            foreach (DataGridViewRow r in _grid.Rows)
                if (!r.Cells["qty"].ReadOnly) { _grid.Focus(); _grid.CurrentCell = r.Cells["qty"]; return; }
        }

        // ============================ SAVE / PRINT ============================

        private void Collect()
        {
            // Commits a value still being typed, otherwise it would be left out.
            if (_grid.IsCurrentCellInEditMode) _grid.EndEdit();
            _inv.No = _no.Text.Trim();
            _inv.Date = _date.Value;
            _inv.Remarks = _reason.Text.Trim();
            // With no bill chosen, the note carries no reference.
            _inv.RefInvoiceId = _billId > 0 ? (long?)_billId : null;
            _inv.PaymentMode = _mode.SelectedIndex == 1 ? "Cash" : _mode.SelectedIndex == 2 ? "Bank" : "Credit";
            _inv.BankLedgerId = _mode.SelectedIndex == 2 && _bank.SelectedItem is Item ? (long?)((Item)_bank.SelectedItem).Id : null;
            _inv.Lines.Clear();
            foreach (DataGridViewRow r in _grid.Rows)
            {
                double q = Num(r.Cells["qty"].Value);
                if (q <= 0) continue;
                _inv.Lines.Add(new InvoiceLine { RefItemId = Convert.ToInt64(r.Cells["item"].Value), Qty = q });
            }
        }

        /// <summary>
        /// AskEditReason can cancel the save. Ui.Try returns true only when the save went through;
        /// afterwards the note is reloaded for the print preview.
        /// </summary>
        private void Save()
        {
            Collect();
            if (!InvoiceEdit.AskEditReason(_inv)) return;
            if (Ui.Try(delegate { InvoiceService.Save(_inv); }))
            {
                if (Ui.Confirm(NoteName + " " + _inv.No + " saved (Rs " + Ui.N(_inv.Total) + ").\n\nPrint it now?"))
                    Ui.Try(delegate { ReportPrinter.Preview(ReportBuilder.InvoiceDoc(InvoiceService.Load(_inv.Id))); });
                // Both the flag and DialogResult OK let FormClosing close without asking.
                _skipConfirm = true;
                DialogResult = DialogResult.OK;
                Close();
            }
        }

        private void PrintThis()
        {
            // once saved, always print the saved version – the document reads the database
            if (_inv.Id > 0 && (_readOnly || TotalQty() == 0)) { Ui.PrintMenu(this, delegate { return ReportBuilder.InvoiceDoc(InvoiceService.Load(_inv.Id)); }); return; }
            // An unsaved note cannot be printed. For a saved note being edited, the print menu
            // shows the saved version, not the quantities on screen.
            if (_inv.Id == 0) { Ui.Warn("Save the " + NoteName.ToLower() + " first, then print it."); return; }
            Ui.PrintMenu(this, delegate { return ReportBuilder.InvoiceDoc(InvoiceService.Load(_inv.Id)); });
        }

        /// <summary>
        /// KeyPreview lets the form see these keys before the focused control; Ctrl+S works only on
        /// an editable form.
        /// </summary>
        private void OnKey(object s, KeyEventArgs e)
        {
            if (e.Control && e.KeyCode == Keys.S && !_readOnly) { e.SuppressKeyPress = true; Save(); }
            else if (e.Control && e.KeyCode == Keys.P) { e.SuppressKeyPress = true; PrintThis(); }
            else if (e.KeyCode == Keys.Escape) { e.SuppressKeyPress = true; Close(); }
            else if (e.KeyCode == Keys.Return && !_grid.ContainsFocus && !_readOnly && !(ActiveControl is Button))
            { e.SuppressKeyPress = true; if (_reason.Focused) FocusQty(); else SelectNextControl(ActiveControl, true, true, true, true); }
        }
    }
}

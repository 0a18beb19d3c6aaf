/*
 * Runs a modal voucher editor for one voucher: the constructor loads an existing voucher or starts
 * a new one, builds the header, rule strip, line grid and footer, then copies the voucher's lines
 * into the grid. Every programmatic grid write happens under the _loading flag, so the
 * CellValueChanged handler reacts only to user edits. Editing goes through PickLedger, OnAmount,
 * SetDrCr, Renumber and Totals, which keep each row's Dr/Cr marker, serial number and the running
 * difference current. Save first commits any open cell edit, settles cheque details, and then
 * copies the header and Collect() output back into the Voucher before VoucherService.Save.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using Zenretra.Core;
using Zenretra.Reports;

namespace Zenretra.UI
{
    public class VoucherForm : Form
    {
        /// <summary>
        /// Holds the voucher being edited; Save writes the header fields, lines and cheque details
        /// back into this same object.
        /// </summary>
        Voucher _v;
        readonly bool _readOnly;
        ComboBox _type;
        Label _no, _diff, _ledInfo;
        NepDateBox _date;
        TextBox _narr;
        EntryGrid _grid;
        /// <summary>
        /// _loading is raised around programmatic cell writes so CellValueChanged does not re-run
        /// OnAmount and Totals. _saved lets FormClosing skip its unsaved-data prompt after a
        /// successful save.
        /// </summary>
        bool _loading, _saved;
        Button _chqBtn;

        public VoucherForm(long id, string type)
        {
            // A new voucher is dated today when today falls inside the session's fiscal year,
            // otherwise on that year's end date.
            _v = id > 0 ? VoucherService.Load(id)
                        : new Voucher
                          { Type = type, FyId = App.Session.Fy.Id,
                            Date = App.Session.Fy.Contains(DateTime.Today) ? DateTime.Today : App.Session.Fy.End };
            var fy = FiscalYearService.Get(_v.FyId);
            // The voucher is locked when its fiscal year is closed, or when it is linked to an
            // invoice, is an opening entry or is a cheque entry.
            _readOnly = fy.Closed || _v.InvoiceId.HasValue || _v.IsOpening || _v.IsChequeEntry;
            Text = (id == 0 ? "New Voucher" : "Voucher " + _v.No) + "   [FY " + fy.Name + "]" + (_readOnly ? "  (read only)" : "");
            Font = Ui.Body; BackColor = Ui.Bg;
            StartPosition = FormStartPosition.CenterParent; Size = new Size(Ui.S(1050), Ui.S(660));
            ShowInTaskbar = false; KeyPreview = true;
            Padding = new Padding(Ui.S(12));

            var head = new FlowLayoutPanel {
                Dock = DockStyle.Top, AutoSize = true, BackColor = Color.White, Padding = new Padding(Ui.S(10), Ui.S(8), Ui.S(10), Ui.S(8)) };
            _type = Ui.Combo(140, false);
            foreach (var t in new[] { "JV", "RV", "PV", "CV" })
                _type.Items.Add(new Item(0, Voucher.TypeName(t), t));
            // Selects the combo item whose Tag matches the voucher's type code; an unknown code
            // leaves nothing selected.
            foreach (Item i in _type.Items) if ((string)i.Tag == _v.Type) _type.SelectedItem = i;
            _no = Ui.Lbl(id > 0 ? _v.No : "(auto)", Ui.F(11f, FontStyle.Bold));
            _date = new NepDateBox(true); _date.Value = _v.Date;
            _narr = Ui.Txt(420); _narr.Text = _v.Narration;
            head.Controls.Add(Ui.Lbl("Type", null, Ui.Muted)); head.Controls.Add(_type);
            head.Controls.Add(Ui.Lbl("  No", null, Ui.Muted)); head.Controls.Add(_no);
            head.Controls.Add(Ui.Lbl("  Miti", null, Ui.Muted)); head.Controls.Add(_date); head.SetFlowBreak(_date, true);
            head.Controls.Add(Ui.Lbl("Narration", null, Ui.Muted)); head.Controls.Add(_narr);

            var rule = new Label {
                Dock = DockStyle.Top, Height = Ui.S(24), BackColor = Color.White, ForeColor = Ui.Muted,
                Font = Ui.F(9f), Padding = new Padding(Ui.S(12), Ui.S(3), 0, 0) };
            // Keeps the explanatory strip in step with the chosen voucher type.
            _type.SelectedIndexChanged += (s, e) => rule.Text = Rule((string)((Item)_type.SelectedItem).Tag);
            rule.Text = Rule(_v.Type);

            _grid = new EntryGrid();
            _grid.AddCol("sn", "#", 28, true); _grid.AddCol("drcr", "Dr/Cr", 45, true);
            _grid.AddLookupCol("ledger", "Ledger  (type to search / F2)", 260);
            _grid.AddCol("dr", "Debit", 100, false, true); _grid.AddCol("cr", "Credit", 100, false, true);
            _grid.AddCol("lnarr", "Line narration", 180);
            // The hidden lid column stores the ledger id as a string; an empty string means no
            // ledger has been picked, and Collect, ShowLedger and CanLeaveRow all test for that.
            _grid.AddCol("lid", "lid", 10, true).Visible = false;
            _grid.LookupRequested += (row, col, text) => PickLedger(row, text);
            // When a user edits an amount, OnAmount may clear the opposite cell. That write is
            // made under _loading, so it does not fire this handler a second time.
            _grid.CellValueChanged += (s, e) => { if (!_loading && e.RowIndex >= 0) { OnAmount(e.RowIndex, _grid.Columns[e.ColumnIndex].Name); Totals(); } };
            _grid.LinesChanged += () => { Renumber(); Totals(); };
            _grid.CurrentCellChanged += (s, e) => ShowLedger();

            var body = new Panel { Dock = DockStyle.Fill, BackColor = Color.White, Padding = new Padding(Ui.S(8)) };
            _ledInfo = new Label {
                Dock = DockStyle.Bottom, Height = Ui.S(24), ForeColor = Ui.Muted, Font = Ui.F(9.5f) };
            var hint = new Label {
                Dock = DockStyle.Bottom, Height = Ui.S(26),
                Text = _readOnly ? "  Read only." :
                    "  Enter: next cell / new line (the difference is filled in automatically)    F2: ledger list    Insert: insert line    Ctrl+Del: remove line    Ctrl+S: save    Esc: close",
                ForeColor = Color.FromArgb(28, 41, 112), BackColor = Color.FromArgb(238, 241, 255),
                Font = Ui.F(9f), TextAlign = ContentAlignment.MiddleLeft };
            body.Controls.Add(_grid); body.Controls.Add(_ledInfo); body.Controls.Add(hint);

            // a line that cannot be saved must never let the cursor leave it
            _grid.CanLeaveRow = row => _grid.RowIsBlank(row)
                || Convert.ToString(_grid.Rows[row].Cells["lid"].Value) != "";

            var foot = new FlowLayoutPanel {
                Dock = DockStyle.Bottom, AutoSize = true, Padding = new Padding(0, Ui.S(8), 0, 0) };
            _diff = new Label { AutoSize = true, Font = Ui.F(11f, FontStyle.Bold), Margin = new Padding(Ui.S(3), Ui.S(10), Ui.S(30), 0) };
            foot.Controls.Add(_diff);
            if (!_readOnly)
            {
                var save = Ui.Btn("Save  (Ctrl+S)", Ui.BtnKind.Primary, (s, e) => Save());
                foot.Controls.Add(save);
                _grid.ExitTo = save;
                foot.Controls.Add(Ui.Btn("Remove Line", Ui.BtnKind.Danger, (s, e) => _grid.RemoveCurrentLine()));
                // The button caption shows a summary of the cheque already attached, if there is
                // one.
                _chqBtn = Ui.Btn(_v.Cheque == null ? "Cheque Details..." :
                    ChequeUi.Summary(_v.Cheque), Ui.BtnKind.Secondary, (s, e) => AskCheque(ChequeSide()));
                new ToolTip().SetToolTip(_chqBtn,
                    "Receipt by cheque: debit 'Cheques in Hand'. Payment by cheque: credit 'Cheques Issued'.");
                foot.Controls.Add(_chqBtn);
            }
            foot.Controls.Add(Ui.Btn("Print", Ui.BtnKind.Secondary, (s, e) =>
                { if (_v.Id > 0) Ui.PrintMenu(this, () => AccountReports.VoucherDoc(VoucherService.Load(_v.Id))); else Ui.Warn("Save the voucher first."); }));
            foot.Controls.Add(Ui.Btn("Close", Ui.BtnKind.Secondary, (s, e) => Close()));

            // WinForms docks the last-added control first, so head sits at the very top with rule
            // below it and foot at the bottom. body is brought to the front so it is docked last
            // and fills the remaining space.
            Controls.Add(body); Controls.Add(foot); Controls.Add(rule); Controls.Add(head);
            body.BringToFront();

            // fill lines
            _loading = true;
            foreach (var l in _v.Lines)
            {
                int r = _grid.NewLine();
                _grid.Rows[r].Cells["lid"].Value = l.LedgerId.ToString();
                _grid.Rows[r].Cells["ledger"].Value = l.LedgerName;
                if (l.Dr > 0) _grid.Rows[r].Cells["dr"].Value = l.Dr;
                if (l.Cr > 0) _grid.Rows[r].Cells["cr"].Value = l.Cr;
                _grid.Rows[r].Cells["lnarr"].Value = l.Narration;
            }
            // A voucher with no lines still gets one blank row to type into.
            if (_grid.Rows.Count == 0) _grid.NewLine();
            _loading = false;
            // This runs after _loading is cleared, but SetDrCr raises the flag itself, so filling
            // the Dr/Cr column does not trigger OnAmount.
            for (int r = 0; r < _grid.Rows.Count; r++) SetDrCr(r);
            Renumber(); Totals();
            // Read-only mode also empties LookupColumns, so the grid keeps no lookup column.
            if (_readOnly) { _grid.ReadOnly = true; _grid.LookupColumns.Clear(); _type.Enabled = false; _date.Enabled = false; _narr.Enabled = false; }

            KeyDown += (s, e) =>
            {
                // The form sees these keys before the focused control because KeyPreview is on.
                // Ctrl+S works only when the voucher is editable, while Esc always closes.
                if (e.Control && e.KeyCode == Keys.S && !_readOnly) { e.SuppressKeyPress = true; Save(); }
                else if (e.KeyCode == Keys.Escape) { e.SuppressKeyPress = true; Close(); }
                else if (e.KeyCode == Keys.Return && !_grid.ContainsFocus && !_readOnly)
                {
                    e.SuppressKeyPress = true;
                    // Enter in the narration box jumps to the ledger cell of the last grid row;
                    // Enter elsewhere outside the grid moves to the next control.
                    if (_narr.Focused) { _grid.Focus(); _grid.GoTo(_grid.Rows.Count - 1, "ledger"); }
                    else SelectNextControl(ActiveControl, true, true, true, true);
                }
            };
            FormClosing += (s, e) =>
            {
                // the app is signing out after being idle: no question must block the close
                if (_readOnly || _saved || IdleLock.SigningOut) return;
                // A read-only or already-saved voucher closes without a prompt. Otherwise the user
                // is asked only when Collect finds at least one non-blank line.
                if (Collect().Count > 0 && !Ui.Confirm("Close without saving this voucher?")) e.Cancel = true;
            };
            Shown += (s, e) => { if (!_readOnly) _narr.Focus(); };
        }

        /// <summary>
        /// Returns the one-line posting guide for a type code, and an empty string for any other
        /// code.
        /// </summary>
        static string Rule(string t)
        {
            switch (t)
            {
                case "JV": return "Journal: adjustments between ledgers (no Cash/Bank). Example: Dr Expense / Cr Payable.";
                case "RV": return "Receipt: money received.  Dr Cash or Bank  /  Cr Party, Income or other ledger.";
                case "PV": return "Payment: money paid.  Dr Party, Expense or other ledger  /  Cr Cash or Bank.";
                case "CV": return "Contra: transfer between Cash and Bank only (deposit, withdrawal, bank to bank).";
            }
            return "";
        }

        /// <summary>
        /// Fills the chosen ledger into the row and, when the row has no amount yet, proposes the
        /// amount that would balance the voucher.
        /// </summary>
        void PickLedger(int row, string text)
        {
            if (_readOnly) return;
            var d = Editors.PickLedger(this, text);
            if (d == null) { _grid.Focus(); return; }
            _loading = true;
            var r = _grid.Rows[row];
            r.Cells["lid"].Value = Convert.ToString(d["id"]);
            r.Cells["ledger"].Value = d["Ledger"];
            // pre-fill the balancing side
            double dr = 0, cr = 0;
            // The row being filled is left out, so only the other lines count toward the
            // imbalance.
            for (int i = 0; i < _grid.Rows.Count; i++) if (i != row)
                { dr += EntryGrid.Num(_grid.Rows[i].Cells["dr"].Value); cr += EntryGrid.Num(_grid.Rows[i].Cells["cr"].Value); }
            if (EntryGrid.Num(r.Cells["dr"].Value) == 0 && EntryGrid.Num(r.Cells["cr"].Value) == 0)
            {
                // Example: the other rows hold Dr 500 and Cr 200, so this row gets Cr 300; with Dr
                // 200 and Cr 500 it would get Dr 300 instead. Equal totals leave both cells empty.
                if (dr > cr) r.Cells["cr"].Value = App.R2(dr - cr);
                else if (cr > dr) r.Cells["dr"].Value = App.R2(cr - dr);
            }
            _loading = false;
            SetDrCr(row); Renumber(); Totals();
            // The cursor lands on whichever amount column holds the value, so the user can adjust
            // the proposed figure right away.
            _grid.Focus(); _grid.GoTo(row, EntryGrid.Num(r.Cells["cr"].Value) > 0 ? "cr" : "dr");
        }

        /// <summary>
        /// Keeps only one side per row. Typing a positive debit clears the credit, and the reverse
        /// is also true; entering zero leaves the other side as it was.
        /// </summary>
        void OnAmount(int row, string col)
        {
            var r = _grid.Rows[row];
            _loading = true;
            if (col == "dr" && EntryGrid.Num(r.Cells["dr"].Value) > 0) r.Cells["cr"].Value = null;
            if (col == "cr" && EntryGrid.Num(r.Cells["cr"].Value) > 0) r.Cells["dr"].Value = null;
            _loading = false;
            SetDrCr(row);
        }

        /// <summary>
        /// Derives the Dr/Cr marker from whichever amount is positive, checking the debit first; a
        /// row with neither amount gets an empty marker.
        /// </summary>
        void SetDrCr(int row)
        {
            var r = _grid.Rows[row];
            _loading = true;
            r.Cells["drcr"].Value = EntryGrid.Num(r.Cells["dr"].Value) > 0 ? "Dr"
                : EntryGrid.Num(r.Cells["cr"].Value) > 0 ? "Cr" : "";
            _loading = false;
        }

        void Renumber()
        {
            _loading = true;
            for (int i = 0; i < _grid.Rows.Count; i++) _grid.Rows[i].Cells["sn"].Value = (i + 1).ToString();
            _loading = false;
        }

        /// <summary>
        /// Recomputes both totals over every row. Differences under 0.005 after App.R2 count as
        /// zero. Example: Dr 1000 and Cr 750 shows "Difference: 250 (more Dr)" in the danger
        /// colour. "Balanced" and the success colour appear only when the totals match and the
        /// debit total is above zero.
        /// </summary>
        void Totals()
        {
            double dr = 0, cr = 0;
            foreach (DataGridViewRow r in _grid.Rows)
            { dr += EntryGrid.Num(r.Cells["dr"].Value); cr += EntryGrid.Num(r.Cells["cr"].Value); }
            double diff = App.R2(dr - cr);
            _diff.Text = "Debit: " + Ui.N(dr) + "     Credit: " + Ui.N(cr) +
                (Math.Abs(diff) < 0.005 ? (dr > 0 ? "     Balanced" : "")
                    : "     Difference: " + Ui.N(Math.Abs(diff)) + (diff > 0 ? " (more Dr)" : " (more Cr)"));
            _diff.ForeColor = Math.Abs(diff) < 0.005 && dr > 0 ? Ui.Success : Ui.Danger;
        }

        /// <summary>
        /// Shows the current row's ledger name, group and balance. A row with no ledger clears the
        /// label, while an id that Ledgers(true) does not return leaves the previous text
        /// unchanged.
        /// </summary>
        void ShowLedger()
        {
            if (_grid.CurrentCell == null) return;
            string lid = Convert.ToString(_grid.Rows[_grid.CurrentCell.RowIndex].Cells["lid"].Value);
            if (lid == "") { _ledInfo.Text = ""; return; }
            var led = Accounting.Ledgers(true).FirstOrDefault(x => x.Id == long.Parse(lid));
            if (led == null) return;
            // The balance is asked for as an opening balance on tomorrow's date, so that the
            // figure reflects entries dated today.
            _ledInfo.Text = led.Name + "  (" + led.GroupName + ")     Balance today: "
                + Accounting.DrCr(Accounting.OpeningBalance(led, DateTime.Today.AddDays(1)));
        }

        List<VoucherLine> Collect()
        {
            var list = new List<VoucherLine>();
            foreach (DataGridViewRow r in _grid.Rows)
            {
                string lid = Convert.ToString(r.Cells["lid"].Value);
                // A row is skipped only when it has no ledger and no amount. A row with an amount
                // but no ledger is kept with LedgerId 0, and a ledger with no amount is kept too.
                if (lid == "" && EntryGrid.Num(r.Cells["dr"].Value) == 0 && EntryGrid.Num(r.Cells["cr"].Value) == 0) continue;
                list.Add(new VoucherLine {
                    LedgerId = lid == "" ? 0 : long.Parse(lid), LedgerName = Convert.ToString(r.Cells["ledger"].Value),
                    Dr = EntryGrid.Num(r.Cells["dr"].Value), Cr = EntryGrid.Num(r.Cells["cr"].Value),
                    Narration = Convert.ToString(r.Cells["lnarr"].Value) });
            }
            return list;
        }

        /// <summary>
        /// Returns "R" for a received cheque (Cheques in Hand debited) or "I" for an issued cheque
        /// (Cheques Issued credited). The first matching line in row order decides; null means
        /// neither ledger is used that way.
        /// </summary>
        string ChequeSide()
        {
            long hand = ChequeService.HandLedger, issued = ChequeService.IssuedLedger;
            foreach (var l in Collect())
            {
                if (l.LedgerId == hand && l.Dr > 0) return "R";
                if (l.LedgerId == issued && l.Cr > 0) return "I";
            }
            return null;
        }

        /// <summary>
        /// Returns true only when the cheque dialog produced details. A null side shows guidance
        /// instead, and a cancelled dialog leaves the existing details in place.
        /// </summary>
        bool AskCheque(string side)
        {
            if (side == null)
            { Ui.Info("To record a cheque, debit 'Cheques in Hand (not yet cleared)' for a cheque received\n"
                    + "or credit 'Cheques Issued (not yet presented)' for a cheque given."); return false; }
            var d = ChequeUi.Ask(this, _v.Cheque, side == "R", _date.Value);
            if (d == null) return false;
            _v.Cheque = d;
            // _chqBtn exists only in editable mode, so the null check covers a form built without
            // it.
            if (_chqBtn != null) _chqBtn.Text = ChequeUi.Summary(d);
            return true;
        }

        void Save()
        {
            // Ends any open cell edit first, so a value still being typed is counted by ChequeSide
            // and Collect.
            if (_grid.IsCurrentCellInEditMode) _grid.EndEdit();
            string cSide = ChequeSide();
            // Saving is abandoned if a cheque ledger line exists but the user cancels the cheque
            // dialog. When no cheque ledger is used, any earlier cheque details are dropped.
            if (cSide != null && _v.Cheque == null && !AskCheque(cSide)) return;
            if (cSide == null) _v.Cheque = null;
            _v.Type = (string)((Item)_type.SelectedItem).Tag;
            _v.Date = _date.Value;
            _v.Narration = _narr.Text.Trim();
            _v.FyId = App.Session.Fy.Id;
            // An existing voucher keeps the fiscal year it was stored under rather than taking the
            // session's current year.
            if (_v.Id > 0) _v.FyId = VoucherService.Load(_v.Id).FyId;
            _v.Lines = Collect();
            if (Ui.Try(() => VoucherService.Save(_v)))
            {
                // Setting _saved before Close stops FormClosing from asking about unsaved lines.
                _saved = true;
                Ui.Info(Voucher.TypeName(_v.Type) + " voucher " + _v.No + " saved (Rs " + Ui.N(_v.TotalDr) + ").");
                DialogResult = DialogResult.OK; Close();
            }
        }
    }
}

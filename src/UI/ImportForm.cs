/*
 * Shows the rows of an Excel or CSV file of products or parties, lets the user correct cells,
 * delete rows and re-run validation, and imports only when no row is red or yellow. Loading,
 * checking and importing are done by ImportService. The form keeps the current ImportRow list in
 * _rows, and Fill redraws the whole grid from it after every change, colouring each row by Status
 * and recounting the rows that decide whether Import is enabled. Finished cell edits are copied
 * back into the row's Values, so Re-check and Import see the typed text.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using Zenretra.Core;

namespace Zenretra.UI
{
    /// <summary>Grid for products or parties: Excel row, validation status and the row's own values.</summary>
    public class ImportForm : Form
    {
        /// <summary>
        /// True for products, false for parties; picks the columns, the texts and the ImportService
        /// lists and calls.
        /// </summary>
        private readonly bool _products;
        private readonly DataGridView _grid;
        private readonly Label _summary;
        private readonly Button _importBtn;
        /// <summary>
        /// Grid row i always shows _rows[i]; CellEndEdit and DeleteSelected rely on this one-to-one
        /// order, which Fill rebuilds each time.
        /// </summary>
        private List<ImportRow> _rows = new List<ImportRow>();
        /// <summary>
        /// Count returned by ImportService.Import, set only after a successful import; stays 0 if
        /// the dialog is closed any other way.
        /// </summary>
        public int Imported;

        public ImportForm(bool products)
        {
            _products = products;
            Text = "Import " + (products ? "Products" : "Parties") + " from Excel";
            Font = Ui.Body;
            BackColor = Ui.Bg;
            StartPosition = FormStartPosition.CenterParent;
            Size = new Size(Ui.S(1150), Ui.S(680));
            MinimumSize = new Size(Ui.S(820), Ui.S(480));
            ShowInTaskbar = false;
            KeyPreview = true;
            Padding = new Padding(Ui.S(10));

            // ---- top bar: how it works
            var top = new FlowLayoutPanel { Dock = DockStyle.Top, AutoSize = true, BackColor = Color.White,
                Padding = new Padding(Ui.S(8), Ui.S(6), Ui.S(8), Ui.S(6)) };
            top.Controls.Add(Ui.Btn("1. Download Sample", Ui.BtnKind.Secondary, (s, e) => SaveSample()));
            top.Controls.Add(Ui.Btn("2. Choose Filled File...", Ui.BtnKind.Primary, (s, e) => ChooseFile()));
            top.Controls.Add(Ui.Btn("Delete Selected Rows  (Del)", Ui.BtnKind.Danger, (s, e) => DeleteSelected()));
            top.Controls.Add(Ui.Btn("Re-check", Ui.BtnKind.Secondary, (s, e) => Recheck()));
            var help = new Label { Dock = DockStyle.Top, Height = Ui.S(62), BackColor = Color.FromArgb(238, 241, 255),
                ForeColor = Color.FromArgb(28, 41, 112), Font = Ui.F(9.5f, FontStyle.Regular),
                Padding = new Padding(Ui.S(10), Ui.S(4), Ui.S(10), 0),
                Text = (products
                    ? "Required: Code, Name, Unit. A product code that already exists in BRANOLIO (or is repeated in the file) is RED."
                    : "Required: Name, Type (Customer / Supplier / Both). A PAN or name that already exists in BRANOLIO (or is repeated in the file) is RED.")
                    + "  YELLOW rows have something to correct (you can type in the cell, then Re-check).\n"
                    + "Delete the red rows (select them, press Del). Import works only when every row is green. "
                    + (products ? "Opening stock is entered in BRANOLIO, not from Excel." : "Opening balances are entered in BRANOLIO (Opening Balances), not from Excel.") };

            // ---- grid
            _grid = Ui.Grid();
            // The grid is editable so mistakes can be fixed in place; the row, status and problem
            // columns are read-only per column.
            _grid.ReadOnly = false;
            // Rows come only from the chosen file, and the grid's own delete is off so that Del
            // goes through DeleteSelected, which also updates _rows and rechecks.
            _grid.AllowUserToAddRows = false;
            _grid.AllowUserToDeleteRows = false;
            _grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect;
            _grid.MultiSelect = true;
            _grid.AutoGenerateColumns = false;
            // Column order is Excel Row, Status, one column per entry in Cols, then Problem; Fill
            // adds cell values in exactly this order, so both must change together.
            _grid.Columns.Add(new DataGridViewTextBoxColumn { Name = "__row", HeaderText = "Excel Row", ReadOnly = true, FillWeight = 45 });
            _grid.Columns.Add(new DataGridViewTextBoxColumn { Name = "__status", HeaderText = "Status", ReadOnly = true, FillWeight = 80 });
            foreach (string col in Cols)
                _grid.Columns.Add(new DataGridViewTextBoxColumn { Name = col, HeaderText = col, FillWeight = col == "Name" || col == "Address" ? 150 : 70 });
            _grid.Columns.Add(new DataGridViewTextBoxColumn { Name = "__msg", HeaderText = "Problem", ReadOnly = true, FillWeight = 220 });
            // Stores the edited text, trimmed and with null as empty, under the column's name; the
            // row's status and colour stay as they are until Re-check.
            _grid.CellEndEdit += (s, e) =>
            {
                int i = e.RowIndex;
                // Ignores header or out-of-range indexes, so an event for a row outside _rows does
                // nothing.
                if (i < 0 || i >= _rows.Count) return;
                string col = _grid.Columns[e.ColumnIndex].Name;
                _rows[i].Values[col] = Convert.ToString(_grid.Rows[i].Cells[col].Value ?? string.Empty).Trim();
            };
            _grid.KeyDown += (s, e) =>
            {
                // Del deletes rows only when no cell is being edited, so inside a cell it still
                // erases text.
                if (e.KeyCode == Keys.Delete && !_grid.IsCurrentCellInEditMode) { e.Handled = true; DeleteSelected(); }
            };

            // ---- bottom
            var bottom = new Panel { Dock = DockStyle.Bottom, Height = Ui.S(54), BackColor = Ui.Bg };
            _summary = new Label { Dock = DockStyle.Fill, TextAlign = ContentAlignment.MiddleLeft, Font = Ui.Bold, UseMnemonic = false };
            var right = new FlowLayoutPanel { Dock = DockStyle.Right, AutoSize = true, Padding = new Padding(0, Ui.S(8), 0, 0) };
            _importBtn = Ui.Btn("3. Import", Ui.BtnKind.Primary, (s, e) => DoImport());
            right.Controls.Add(_importBtn);
            right.Controls.Add(Ui.Btn("Close", Ui.BtnKind.Secondary, (s, e) => Close()));
            bottom.Controls.Add(_summary);
            bottom.Controls.Add(right);

            var pad = new Panel { Dock = DockStyle.Fill, BackColor = Color.White, Padding = new Padding(Ui.S(6)) };
            pad.Controls.Add(_grid);
            Controls.Add(pad);
            Controls.Add(bottom);
            Controls.Add(help);
            Controls.Add(top);
            // Docked controls are laid out from the back of the z-order, so bringing the Fill
            // panel to the front makes it take only the space left by the top bar, help text and
            // bottom bar.
            pad.BringToFront();

            // KeyPreview lets the form see Escape even when the grid has focus.
            KeyDown += (s, e) => { if (e.KeyCode == Keys.Escape) Close(); };
            // With no rows yet, this shows the start hint and leaves Import disabled.
            Fill();
        }

        private string[] Cols => _products ? ImportService.ProductCols : ImportService.PartyCols;

        private void SaveSample()
        {
            using (var d = new SaveFileDialog { Filter = "Excel workbook (*.xlsx)|*.xlsx", FileName = "BRANOLIO " + (_products ? "Products" : "Parties") + " Sample.xlsx" })
            {
                if (d.ShowDialog(this) != DialogResult.OK) return;
                // The offer to open the file is made only when Ui.Try reports the sample was
                // written.
                if (Ui.Try(() => ImportService.WriteSample(d.FileName, _products)) && Ui.Confirm("Sample saved:\n" + d.FileName + "\n\nOpen it now in Excel?"))
                    Ui.OpenPath(d.FileName);
            }
        }

        private void ChooseFile()
        {
            using (var d = new OpenFileDialog { Filter = "Excel or CSV (*.xlsx, *.csv)|*.xlsx;*.csv", Title = "Choose the filled " + (_products ? "products" : "parties") + " file" })
            {
                if (d.ShowDialog(this) != DialogResult.OK) return;
                List<ImportRow> rows = null;
                Cursor = Cursors.WaitCursor;
                // If loading fails, the method returns before _rows is replaced, so the earlier
                // rows stay shown; the finally block still resets the cursor.
                try { if (!Ui.Try(() => rows = ImportService.Load(d.FileName, _products))) return; }
                finally { Cursor = Cursors.Default; }
                _rows = rows;
                Fill();
            }
        }

        private void Recheck()
        {
            // Commits a cell still being edited so CellEndEdit copies its text into _rows before
            // the check runs.
            if (_grid.IsCurrentCellInEditMode) _grid.EndEdit();
            Ui.Try(() => ImportService.Check(_rows, _products));
            // Fill runs even if Check failed, so the grid shows whatever statuses the rows now
            // hold.
            Fill();
        }

        private void DeleteSelected()
        {
            if (_grid.SelectedRows.Count == 0) { Ui.Warn("Select the rows to delete (click the row, Ctrl+click for more)."); return; }
            var idx = new List<int>();
            foreach (DataGridViewRow r in _grid.SelectedRows) idx.Add(r.Index);
            // Removes from the highest index down so each removal leaves the lower indexes valid;
            // with rows 2 and 5 selected, 5 goes first and row 2 is still at index 2.
            idx.Sort(); idx.Reverse();
            foreach (int i in idx)
                if (i < _rows.Count) _rows.RemoveAt(i);
            // Validates the remaining rows again, since a row is red when it is repeated elsewhere
            // in the file.
            Ui.Try(() => ImportService.Check(_rows, _products));
            Fill();
        }

        private void Fill()
        {
            _grid.Rows.Clear();
            int ok = 0, err = 0, dup = 0;
            foreach (ImportRow ir in _rows)
            {
                // Any status other than OK or Duplicate is shown as "Correct".
                var vals = new List<object> { ir.ExcelRow, ir.Status == "OK" ? "OK" : ir.Status == "Duplicate" ? "Duplicate" : "Correct" };
                foreach (string col in Cols) vals.Add(ir[col]);
                vals.Add(ir.Message);
                int r = _grid.Rows.Add(vals.ToArray());
                Color back = ir.Status == "Duplicate" ? Color.FromArgb(254, 202, 202)        // RED: already in the software or repeated in the sheet
                    : ir.Status == "Error" ? Color.FromArgb(254, 240, 138)                    // YELLOW: has something to correct
                    : Color.FromArgb(220, 252, 231);                                          // GREEN: ready
                _grid.Rows[r].DefaultCellStyle.BackColor = back;
                _grid.Rows[r].DefaultCellStyle.SelectionBackColor = ControlPaint.Dark(back, 0.08f);
                _grid.Rows[r].DefaultCellStyle.ForeColor = ir.Status == "Duplicate" ? Color.FromArgb(153, 27, 27) : Ui.Text;
                // Anything not OK or Duplicate counts as an error, matching the yellow colour
                // chosen above.
                if (ir.Status == "OK") ok++; else if (ir.Status == "Duplicate") dup++; else err++;
            }
            if (_rows.Count == 0)
            {
                _summary.Text = "Download the sample, fill it in Excel, then choose the file.";
                _summary.ForeColor = Ui.Muted;
            }
            else
            {
                _summary.Text = _rows.Count + " rows:   " + ok + " ready"
                    + (dup > 0 ? "   " + dup + " RED (delete them)" : string.Empty)
                    + (err > 0 ? "   " + err + " YELLOW (correct or delete)" : string.Empty);
                _summary.ForeColor = (dup + err) > 0 ? Ui.Danger : Color.FromArgb(0x16, 0x65, 0x34);
            }
            // Import needs at least one row and no red or yellow row; 10 rows with 1 Duplicate
            // leave it disabled and the button reads just "3. Import".
            _importBtn.Enabled = _rows.Count > 0 && dup + err == 0;
            _importBtn.Text = _rows.Count > 0 && dup + err == 0 ? "3. Import " + ok + " " + (_products ? "Products" : "Parties") : "3. Import";
        }

        private void DoImport()
        {
            // Commits a pending cell edit so the import uses the typed value.
            if (_grid.IsCurrentCellInEditMode) _grid.EndEdit();
            int n = 0;
            if (!Ui.Confirm("Import " + _rows.Count + " " + (_products ? "products" : "parties") + " now?")) return;
            Cursor = Cursors.WaitCursor;
            bool ok;
            try { ok = Ui.Try(() => n = ImportService.Import(_rows, _products)); }
            finally { Cursor = Cursors.Default; }
            // On failure the form stays open and the rows are redrawn.
            if (!ok) { Fill(); return; }
            Imported = n;
            Ui.Info(n + " " + (_products ? "products" : "parties") + " imported.");
            // DialogResult OK tells the caller that rows were imported and that Imported holds
            // their count.
            DialogResult = DialogResult.OK;
            Close();
        }
    }
}

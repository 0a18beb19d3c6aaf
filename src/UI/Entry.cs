/*
 * Turns a DataGridView into a keyboard-driven line editor and provides a modal search dialog for
 * choosing records. EntryGrid handles Tab, Enter, Insert, Delete, F2 and Down itself: it moves
 * across editable cells, appends or removes rows, evaluates arithmetic in expression columns and
 * leaves the grid once a blank line is reached. For lookup columns it never opens a dialog itself.
 * It only raises LookupRequested with the row, the column and any typed character, and the handler
 * decides what to show. Picker filters a loaded DataTable as the user types and returns the chosen
 * row and its "id". Its initial search text matches the character that LookupRequested carries.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Globalization;
using System.Windows.Forms;
using Zenretra.Core;

namespace Zenretra.UI
{
    /// <summary>
    /// Data-entry grid behaving like a spreadsheet: every cell is exposed
    /// as an editable text box; double-clicking or typing on a lookup column
    /// opens the search picker. Tab and Enter move right and wrap to the
    /// next row, appending a new line when needed; typing replaces the cell content.
    /// </summary>
    public class EntryGrid : DataGridView
    {
        /// <summary>Columns that accept arithmetic expressions ("12*4") - they evaluate on commit.</summary>
        public readonly HashSet<string> ExprColumns = new HashSet<string>();
        /// <summary>
        /// Lookup columns are read-only to the cell editor but still count as editable for
        /// navigation and blank-row checks, so the cursor stops on them.
        /// </summary>
        public readonly HashSet<string> LookupColumns = new HashSet<string>();
        /// <summary>
        /// Asked before leaving a row past its last editable cell, or before Down adds a line.
        /// Returning false keeps the cursor where it is, and null allows every move.
        /// </summary>
        public Func<int, bool> CanLeaveRow;
        public event Action<int, string, string> LookupRequested; // row, column, initial typed text
        /// <summary>
        /// Raised with the row index before the row is removed, so handlers can still read its
        /// cells.
        /// </summary>
        public event Action<int> RowRemoving;
        /// <summary>
        /// Raised only by RemoveCurrentLine. Lines added by Advance, Insert or Down do not raise
        /// it.
        /// </summary>
        public event Action LinesChanged;
        /// <summary>The control Enter (and a Tab onto a blank line) leaves the grid for - normally a screen's Post button. Keyboard-only: no mouse needed, no stray blank row.</summary>
        public System.Windows.Forms.Control ExitTo;

        /// <summary>
        /// Scans every row with RowIsBlank, so any content in a writable or lookup cell counts.
        /// </summary>
        private bool AnyFilledRow()
        {
            for (int r = 0; r < Rows.Count; r++)
                if (!RowIsBlank(r)) return true;
            return false;
        }

        /// <summary>Enter/Tab on a blank line means "done entering" - focus jumps to the screen's Post button and the blank line is simply left behind. Enter on a completely empty document does nothing, so an accidental keystroke can't jump away from the form.</summary>
        private bool TryExit(bool viaEnter)
        {
            if (CurrentCell == null) return false;
            int r = CurrentCell.RowIndex;
            // A row with any content never exits. The caller then advances instead.
            if (!RowIsBlank(r)) return false;
            // Tab may exit even from an empty document, but Enter needs at least one filled row
            // somewhere.
            if (viaEnter && !AnyFilledRow()) return false;
            // Discards whatever is still in the editor of the blank row before focus moves away.
            if (IsCurrentCellInEditMode) CancelEdit();
            if (ExitTo != null && ExitTo.Visible && ExitTo.Enabled) ExitTo.Focus();
            else { var f = FindForm(); if (f != null) f.SelectNextControl(this, true, true, true, true); }
            return true;
        }

        public EntryGrid()
        {
            Dock = DockStyle.Fill;
            AllowUserToAddRows = false;
            AllowUserToDeleteRows = false;
            AllowUserToResizeRows = false;
            RowHeadersVisible = false;
            MultiSelect = false;
            SelectionMode = DataGridViewSelectionMode.CellSelect;
            EditMode = DataGridViewEditMode.EditOnKeystrokeOrF2;
            AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill;
            BackgroundColor = Color.White;
            BorderStyle = BorderStyle.None;
            GridColor = Color.FromArgb(221, 226, 240);
            EnableHeadersVisualStyles = false;
            ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing;
            ColumnHeadersHeight = Ui.S(34);
            ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(28, 41, 112);
            ColumnHeadersDefaultCellStyle.ForeColor = Color.White;
            ColumnHeadersDefaultCellStyle.Font = Ui.Bold;
            ColumnHeadersDefaultCellStyle.SelectionBackColor = Color.FromArgb(28, 41, 112);
            Font = Ui.F(10.5f);
            RowTemplate.Height = Ui.S(32);
            DefaultCellStyle.SelectionBackColor = Color.FromArgb(254, 243, 199);
            DefaultCellStyle.SelectionForeColor = Ui.Text;
            DefaultCellStyle.Padding = new Padding(Ui.S(4), 0, Ui.S(4), 0);
            AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(248, 250, 252);
            // The classic skin restyles the whole grid, so the selection colours are set again to
            // keep the same highlight.
            if (Skin.Classic) { Skin.StyleGrid(this, true); DefaultCellStyle.SelectionBackColor = Color.FromArgb(254, 243, 199); DefaultCellStyle.SelectionForeColor = Ui.Text; }
            // With StandardTab off, Tab reaches this grid's key handling instead of moving focus
            // to another control.
            StandardTab = false;

            // A value typed in an expression column that evaluates to a proper (>=0) number
            // commits its result - typing "12*4" records 48. Negatives are left as-is
            // for the screen to reject as what they look like.
            CellValueChanged += (s, e) =>
            {
                // Header events carry index -1 and are ignored, as is every column not listed in
                // ExprColumns.
                if (e.RowIndex < 0 || e.ColumnIndex < 0 || !ExprColumns.Contains(Columns[e.ColumnIndex].Name)) return;
                var cell = Rows[e.RowIndex].Cells[e.ColumnIndex];
                var t = cell.Value as string;
                double r;
                // Commas are stripped only for the expression test, while TryEval gets the
                // original text. Assigning the rounded double fires this handler again, but the
                // value is then not a string, so it stops there.
                if (t != null && Calc.IsExpression(t.Replace(",", string.Empty)) && Calc.TryEval(t, out r) && r >= 0)
                    cell.Value = Math.Round(r, 4);
            };

            // numeric columns hold double but people type - accept thousand separators
            CellParsing += (s, e) =>
            {
                // Only columns created by AddCol with number set have a double ValueType.
                if (Columns[e.ColumnIndex].ValueType != typeof(double)) return;
                // For example, "1,250.5" becomes "1250.5" and parses to 1250.5. Empty text clears
                // the cell to null.
                var t = Convert.ToString(e.Value).Replace(",", string.Empty).Trim();
                if (t == string.Empty) { e.Value = null; e.ParsingApplied = true; return; }
                double d;
                // Expressions are evaluated here, during parsing, and the result is rounded to
                // four places. When neither branch parses, ParsingApplied stays false and the
                // grid's own parsing runs, and its errors reach OnDataError.
                if (ExprColumns.Contains(Columns[e.ColumnIndex].Name) && Calc.IsExpression(t) && Calc.TryEval(t, out d))
                { e.Value = Math.Round(d, 4); e.ParsingApplied = true; }
                else if (double.TryParse(t, NumberStyles.Float, CultureInfo.InvariantCulture, out d))
                { e.Value = d; e.ParsingApplied = true; }
            };
        }

        /// <summary>
        /// Number columns are right-aligned, shown with format (two decimals with thousand
        /// separators by default) and typed as double, which routes their input through
        /// CellParsing. Read-only columns are shaded grey.
        /// </summary>
        public DataGridViewTextBoxColumn AddCol(string name, string header, float weight, bool readOnly = false, bool number = false, string format = "#,##0.00")
        {
            var c = new DataGridViewTextBoxColumn
            {
                Name = name, HeaderText = header, FillWeight = weight, ReadOnly = readOnly,
                SortMode = DataGridViewColumnSortMode.NotSortable
            };
            if (number)
            {
                c.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight;
                c.DefaultCellStyle.Format = format;
                c.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight;
                c.ValueType = typeof(double);
            }
            if (readOnly) c.DefaultCellStyle.BackColor = Color.FromArgb(241, 245, 249);
            Columns.Add(c);
            return c;
        }

        /// <summary>
        /// The column is read-only, so the text editor never opens on it. White background and bold
        /// text override the grey read-only shading, and registering the name makes navigation stop
        /// on it.
        /// </summary>
        public void AddLookupCol(string name, string header, float weight)
        {
            var c = AddCol(name, header, weight, true);
            c.DefaultCellStyle.BackColor = Color.White;
            c.DefaultCellStyle.Font = Ui.F(10.5f, FontStyle.Bold);
            LookupColumns.Add(name);
        }

        /// <summary>
        /// Always appends at the end and raises no event.
        /// </summary>
        public int NewLine()
        {
            return Rows.Add();
        }

        /// <summary>
        /// Returns the first visible column that is writable or a lookup column, or 0 if there is
        /// none.
        /// </summary>
        private int FirstEditable()
        {
            foreach (DataGridViewColumn c in Columns)
                if (c.Visible && (!c.ReadOnly || LookupColumns.Contains(c.Name))) return c.Index;
            return 0;
        }

        private bool Editable(int col)
        {
            var c = Columns[col];
            return c.Visible && (!c.ReadOnly || LookupColumns.Contains(c.Name));
        }

        /// <summary>
        /// Row indexes out of range are ignored. The column is looked up by name.
        /// </summary>
        public void GoTo(int row, string col)
        {
            if (row >= 0 && row < Rows.Count) CurrentCell = Rows[row].Cells[col];
        }

        /// <summary>Enter/Tab: next editable cell to the right, then the first cell of the next row, with a blank line appended when needed.</summary>
        public void Advance()
        {
            // With no current cell, make sure a row exists and land on the first editable cell of
            // row 0.
            if (CurrentCell == null)
            {
                if (Rows.Count == 0) NewLine();
                CurrentCell = Rows[0].Cells[FirstEditable()];
                return;
            }
            int r = CurrentCell.RowIndex;
            int c = CurrentCell.ColumnIndex;
            // entering on an unfilled lookup cell opens its picker instead of moving on
            if (LookupColumns.Contains(Columns[c].Name) && IsEmpty(Rows[r].Cells[c].Value))
            { RaiseLookup(r, Columns[c].Name, string.Empty); return; }
            for (int x = c + 1; x < Columns.Count; x++)
            {
                if (Editable(x)) { CurrentCell = Rows[r].Cells[x]; return; }
            }
            // Reached only from the last editable cell of the row, so this is the point where the
            // row is left.
            if (CanLeaveRow != null && !CanLeaveRow(r)) return;
            // On the last row, a line is appended so that Rows[r + 1] exists. For example, with 3
            // rows and the cursor on row 2, row 3 is added and selected.
            if (r == Rows.Count - 1) NewLine();
            CurrentCell = Rows[r + 1].Cells[FirstEditable()];
        }

        private static bool IsEmpty(object v)
        {
            // Zero is not empty, because it converts to "0". A whitespace string is not empty
            // either.
            return v == null || v is DBNull || Convert.ToString(v) == string.Empty;
        }

        private void RaiseLookup(int row, string col, string text)
        {
            // With no subscriber the request is dropped and nothing happens.
            if (LookupRequested != null) LookupRequested(row, col, text);
        }

        /// <summary>Single source of removal: raise RowRemoving, take the row out, park an empty line if the sheet would otherwise end, keep the cursor where a user's eye expects.</summary>
        public void RemoveCurrentLine()
        {
            if (CurrentCell == null || Rows.Count == 0) return;
            int r = CurrentCell.RowIndex;
            // Handlers run while the row is still present at index r.
            if (RowRemoving != null) RowRemoving(r);
            Rows.RemoveAt(r);
            // At least one row is kept, so the cursor assignment below always has a target.
            if (Rows.Count == 0) NewLine();
            // Removing a middle row leaves the cursor on the same index, which now holds the
            // following row. Removing the last row moves it to the new last row.
            CurrentCell = Rows[Math.Min(r, Rows.Count - 1)].Cells[FirstEditable()];
            if (LinesChanged != null) LinesChanged();
        }

        // Tab/Enter (including the numeric keypad) leave the grid entirely once it's showing a
        // blank line and the document has something in it; before that they keep walking right
        // and down.
        protected override bool ProcessDialogKey(Keys keyData)
        {
            // Catches Enter and Tab while a cell editor is open. Shift+Tab falls through to the
            // base class.
            var key = keyData & Keys.KeyCode;
            if (key == Keys.Return || (key == Keys.Tab && (keyData & Keys.Shift) == 0))
            {
                // Non-empty typed text is committed first so RowIsBlank sees it. An empty edit is
                // left open, so the row still counts as blank.
                if (IsCurrentCellInEditMode && CurrentCell != null && !IsEmpty(CurrentCell.EditedFormattedValue))
                    EndEdit();
                if (TryExit(key == Keys.Return)) return true;
                // When the grid is not exited, any remaining edit is committed before moving on.
                if (IsCurrentCellInEditMode) EndEdit();
                Advance();
                return true;
            }
            return base.ProcessDialogKey(keyData);
        }

        /// <summary>
        /// Handles keys when no cell editor has focus.
        /// </summary>
        protected override bool ProcessDataGridViewKey(KeyEventArgs e)
        {
            if (e.KeyCode == Keys.Return)
            {
                if (TryExit(true)) return true;
                if (IsCurrentCellInEditMode) EndEdit();
                Advance();
                return true;
            }
            if (e.KeyCode == Keys.Tab && !e.Shift)
            {
                if (TryExit(false)) return true;
                if (IsCurrentCellInEditMode) EndEdit();
                Advance();
                return true;
            }
            if (e.KeyCode == Keys.Insert)
            {
                // Inserts a blank row below the current one, or at the end if there is no current
                // cell. No event is raised.
                int r = (CurrentCell == null ? Rows.Count : CurrentCell.RowIndex + 1);
                Rows.Insert(r, 1);
                CurrentCell = Rows[r].Cells[FirstEditable()];
                return true;
            }
            // Ctrl or Shift with Delete removes the line. This check must stay before the plain
            // Delete branch below, which clears a single cell.
            if (e.KeyCode == Keys.Delete && (e.Control || e.Shift)) { RemoveCurrentLine(); return true; }
            // F2 on a lookup column opens the picker instead of starting an edit.
            if (e.KeyCode == Keys.F2 && CurrentCell != null && LookupColumns.Contains(Columns[CurrentCell.ColumnIndex].Name))
            { RaiseLookup(CurrentCell.RowIndex, Columns[CurrentCell.ColumnIndex].Name, string.Empty); return true; }
            // Down on the last row adds a line only when the row has content and CanLeaveRow
            // allows it. Otherwise the key is swallowed and nothing moves. On other rows the base
            // class handles Down.
            if (e.KeyCode == Keys.Down && CurrentCell != null && CurrentCell.RowIndex == Rows.Count - 1 && !IsCurrentCellInEditMode)
            {
                int r = CurrentCell.RowIndex;
                if (!RowIsBlank(r) && (CanLeaveRow == null || CanLeaveRow(r)))
                {
                    NewLine();
                    CurrentCell = Rows[r + 1].Cells[FirstEditable()];
                }
                return true;
            }
            // clear-cell-with-Delete (writable cells only)
            if (e.KeyCode == Keys.Delete && CurrentCell != null && !CurrentCell.ReadOnly)
            {
                CurrentCell.Value = null;
                // The change notification is raised for this cell, so expression and screen
                // handlers see the cleared value.
                OnCellValueChanged(new DataGridViewCellEventArgs(CurrentCell.ColumnIndex, CurrentCell.RowIndex));
                return true;
            }
            return base.ProcessDataGridViewKey(e);
        }

        /// <summary>
        /// Read-only cells that are not lookups are skipped, so a row holding only read-only values
        /// counts as blank. r must be a valid row index.
        /// </summary>
        public bool RowIsBlank(int r)
        {
            foreach (DataGridViewCell cell in Rows[r].Cells)
            {
                if (cell.ReadOnly && !LookupColumns.Contains(Columns[cell.ColumnIndex].Name)) continue;
                if (!IsEmpty(cell.Value)) return false;
            }
            return true;
        }

        protected override void OnKeyPress(KeyPressEventArgs e)
        {
            // A printable key on a lookup column becomes the picker's starting search text.
            // Control keys such as Backspace go to the base class.
            if (CurrentCell != null && LookupColumns.Contains(Columns[CurrentCell.ColumnIndex].Name) && !char.IsControl(e.KeyChar))
            {
                e.Handled = true;
                RaiseLookup(CurrentCell.RowIndex, Columns[CurrentCell.ColumnIndex].Name, e.KeyChar.ToString());
                return;
            }
            base.OnKeyPress(e);
        }

        protected override void OnCellDoubleClick(DataGridViewCellEventArgs e)
        {
            base.OnCellDoubleClick(e);
            // Header double-clicks carry index -1 and do not raise a lookup.
            if (e.RowIndex >= 0 && e.ColumnIndex >= 0 && LookupColumns.Contains(Columns[e.ColumnIndex].Name))
                RaiseLookup(e.RowIndex, Columns[e.ColumnIndex].Name, string.Empty);
        }

        /// <summary>
        /// No error dialog appears and no exception is thrown. The current cell is cleared, which
        /// is not necessarily the cell that failed.
        /// </summary>
        protected override void OnDataError(bool displayErrorDialogIfNoHandler, DataGridViewDataErrorEventArgs e)
        {
            e.Cancel = false;
            e.ThrowException = false;
            if (CurrentCell != null) CurrentCell.Value = null;
        }

        // helpers used by the screens
        public static double Num(object v)
        {
            if (v == null || v is DBNull) return 0;
            if (v is double) return (double)v;
            double d;
            return double.TryParse(Convert.ToString(v).Replace(",", string.Empty), NumberStyles.Float, CultureInfo.InvariantCulture, out d) ? d : 0;
        }
    }

    /// <summary>Search-type picker dialog (modal) used for items, customers, suppliers, accounts.</summary>
    public class Picker : Form
    {
        private readonly TextBox _search;
        private readonly DataGridView _list;
        private DataTable _data;
        private readonly string[] _searchCols;
        /// <summary>
        /// Returns the new record's id. A value of 0 or less means nothing was added.
        /// </summary>
        private readonly Func<long> _addNew;
        private readonly Func<DataTable> _reload;

        /// <summary>
        /// Set only when the dialog closes with OK.
        /// </summary>
        public long SelectedId;
        public DataRow SelectedRow;

        /// <summary>
        /// load runs once at once and again after each successful add. initial is applied only when
        /// the form is shown.
        /// </summary>
        public Picker(string title, Func<DataTable> load, string[] displayCols, string[] searchCols, string initial, string addLabel = null, Func<long> addNew = null)
        {
            Text = title;
            _reload = load;
            _searchCols = searchCols;
            _addNew = addNew;
            Font = Ui.Body;
            BackColor = Color.White;
            FormBorderStyle = FormBorderStyle.SizableToolWindow;
            StartPosition = FormStartPosition.CenterParent;
            Size = new Size(Ui.S(720), Ui.S(460));
            ShowInTaskbar = false;
            KeyPreview = true;

            var top = new Panel { Dock = DockStyle.Top, Height = Ui.S(46), Padding = new Padding(Ui.S(10), Ui.S(8), Ui.S(10), Ui.S(4)) };
            _search = new TextBox { Dock = DockStyle.Fill, Font = Ui.F(12f) };
            top.Controls.Add(_search);
            // The add button and the F3 shortcut exist only when addNew is given.
            if (addNew != null)
            {
                var b = Ui.Btn(addLabel ?? "+ New (F3)", Ui.BtnKind.Primary, (s, e) => AddNew(), 0);
                b.Dock = DockStyle.Right;
                top.Controls.Add(b);
            }

            _list = Ui.Grid();
            _list.MultiSelect = false;
            _list.StandardTab = true;
            var foot = new Label { Dock = DockStyle.Bottom, Height = Ui.S(26), ForeColor = Ui.Muted, Font = Ui.F(9f), TextAlign = ContentAlignment.MiddleLeft, Padding = new Padding(Ui.S(10), 0, 0, 0), Text = "Type to search  |  Up/Down: move  |  Enter: select  |  Esc: cancel" + (addNew != null ? "  |  F3: add new" : string.Empty) };
            // The Fill list is added first so the top panel and footer claim their edges before it
            // takes the remaining space.
            Controls.Add(_list);
            Controls.Add(foot);
            Controls.Add(top);

            _data = load();
            // Binding to DefaultView lets Filter narrow the list through RowFilter.
            _list.DataSource = _data.DefaultView;
            // Runs after every binding, including the rebind in AddNew, so non-display columns
            // stay hidden and the order is kept.
            _list.DataBindingComplete += (s, e) =>
            {
                // show only the display columns, in the requested order
                foreach (DataGridViewColumn c in _list.Columns) c.Visible = Array.IndexOf(displayCols, c.Name) >= 0;
                for (int i = 0; i < displayCols.Length; i++)
                    if (_list.Columns.Contains(displayCols[i])) _list.Columns[displayCols[i]].DisplayIndex = i;
            };
            _search.TextChanged += (s, e) => Filter();
            // Focus stays in the search box while the arrow and page keys move the list selection.
            // SuppressKeyPress stops Return from reaching the text box.
            _search.KeyDown += (s, e) =>
            {
                if (e.KeyCode == Keys.Down) { MoveSel(1); e.Handled = true; }
                else if (e.KeyCode == Keys.Up) { MoveSel(-1); e.Handled = true; }
                else if (e.KeyCode == Keys.PageDown) { MoveSel(10); e.Handled = true; }
                else if (e.KeyCode == Keys.PageUp) { MoveSel(-10); e.Handled = true; }
                else if (e.KeyCode == Keys.Return) { e.SuppressKeyPress = true; Choose(); }
            };
            _list.KeyDown += (s, e) => { if (e.KeyCode == Keys.Return) { e.Handled = true; Choose(); } };
            _list.CellDoubleClick += (s, e) => { if (e.RowIndex >= 0) Choose(); };
            // KeyPreview lets this handler see Escape and F3 whichever child has focus.
            KeyDown += (s, e) =>
            {
                if (e.KeyCode == Keys.Escape) { DialogResult = DialogResult.Cancel; Close(); }
                else if (e.KeyCode == Keys.F3 && _addNew != null) { e.Handled = true; AddNew(); }
            };
            // Setting the text already triggers Filter, and the caret goes to the end so typing
            // continues after the passed character. The explicit call also covers empty initial
            // text, which triggers no TextChanged.
            Shown += (s, e) => { _search.Text = initial ?? string.Empty; _search.Focus(); _search.SelectionStart = _search.Text.Length; Filter(); };
        }

        private void Filter()
        {
            // Escapes the text for a DataView expression: quotes are doubled and [, % and * are
            // bracketed. For example, "50%" becomes "50[%]".
            string t = _search.Text.Trim().Replace("'", "''").Replace("[", "[[]").Replace("%", "[%]").Replace("*", "[*]");
            if (t == string.Empty) _data.DefaultView.RowFilter = string.Empty;
            else
            {
                var parts = new System.Collections.Generic.List<string>();
                // Each search column is converted to a string and matched with a contains-style
                // LIKE, and the matches are joined with OR. For example, columns code and name
                // with "ab" match rows where either column contains "ab".
                foreach (string c in _searchCols) parts.Add("Convert([" + c + "], 'System.String') LIKE '%" + t + "%'");
                _data.DefaultView.RowFilter = string.Join(" OR ", parts.ToArray());
            }
            // Selects the top match so that Enter chooses it.
            if (_list.Rows.Count > 0) _list.CurrentCell = _list.Rows[0].Cells[FirstVisible()];
        }

        private int FirstVisible()
        {
            foreach (DataGridViewColumn c in _list.Columns) if (c.Visible) return c.Index;
            return 0;
        }

        private void MoveSel(int d)
        {
            if (_list.Rows.Count == 0) return;
            // With no current cell the move starts at row 0 whatever d is. Otherwise the result is
            // clamped: with 5 rows and row 3 selected, PageDown gives 13, clamped to 4.
            int r = _list.CurrentCell == null ? 0 : _list.CurrentCell.RowIndex + d;
            r = Math.Max(0, Math.Min(_list.Rows.Count - 1, r));
            _list.CurrentCell = _list.Rows[r].Cells[FirstVisible()];
        }

        private void Choose()
        {
            if (_list.CurrentRow == null) return;
            var row = _list.CurrentRow.DataBoundItem as DataRowView;
            if (row == null) return;
            SelectedRow = row.Row;
            // Requires an "id" column in the loaded table that converts to Int64.
            SelectedId = Convert.ToInt64(row.Row["id"]);
            DialogResult = DialogResult.OK;
            Close();
        }

        private void AddNew()
        {
            // On success the whole table is reloaded and rebound, then the dialog closes on the
            // row whose id matches. If no row matches, the dialog stays open with the reloaded
            // list.
            long id = _addNew();
            if (id > 0)
            {
                _data = _reload();
                _list.DataSource = _data.DefaultView;
                foreach (DataRow r in _data.Rows)
                    if (Convert.ToInt64(r["id"]) == id) { SelectedRow = r; SelectedId = id; DialogResult = DialogResult.OK; Close(); return; }
            }
        }
    }
}

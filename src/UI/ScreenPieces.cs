/*
 * Holds three screen pieces: a type-to-filter helper for combo boxes, a standard Save/Cancel
 * dialog, and the voucher list page. ComboSearch wires closures that share one lazily created
 * floating ListBox and a busy flag, so typing, keys, focus loss and mouse clicks all act on the
 * same list. FormDialog builds a two-column table inside a scrolling host, sizes itself to that
 * content on load and keeps itself on screen when shown. VoucherListPage reads its filters, fills
 * the grid and total from VoucherService.List, and reloads after every dialog it opens.
 */
using System;
using System.Data;
using System.Drawing;
using System.Reflection;
using System.Windows.Forms;
using Zenretra.Core;
using Zenretra.Nepali;
using Zenretra.Reports;

namespace Zenretra.UI
{
    /// <summary>
    /// Type-to-filter for dropdowns. Typing shows only the matching items in a
    /// searchable panel directly below the field; Up/Down move through it, Enter or Tab
    /// picks one and Escape closes it. The field stays fully editable for values that
    /// match nothing.
    /// </summary>
    public static class ComboSearch
    {
        /// <summary>
        /// Pairs the original combo item with its display text, so the list shows the combo's own
        /// text while choosing hands back the original object.
        /// </summary>
        private class Pick
        {
            public object Item;
            public string Text;
            public override string ToString() { return Text; }
        }

        public static void Attach(ComboBox c)
        {
            c.AutoCompleteMode = AutoCompleteMode.None;
            ListBox list = null;
            // True while choose writes the selection, so a TextUpdate raised during that write
            // does not rebuild and reopen the list.
            bool busy = false;
            Action hide = delegate { if (list != null) list.Visible = false; };
            // The key handlers act only when this is true; otherwise Up, Down, Enter, Tab and
            // Escape reach the combo unchanged.
            Func<bool> open = () => list != null && list.Visible && list.Items.Count > 0;
            Action<object> choose = delegate(object item)
            {
                busy = true;
                try
                {
                    c.SelectedItem = item;
                    c.Text = c.GetItemText(item);
                    // Places the caret after the chosen text so further typing appends to it.
                    c.SelectionStart = c.Text.Length;
                    // Setting SelectedItem alone does not raise SelectionChangeCommitted.
                    MethodInfo raise = typeof(ComboBox).GetMethod(
                        "OnSelectionChangeCommitted", BindingFlags.NonPublic | BindingFlags.Instance);
                    // If the method is not found, the item is still selected but
                    // SelectionChangeCommitted handlers do not run.
                    if (raise != null) raise.Invoke(c, new object[] { EventArgs.Empty });
                }
                finally { busy = false; }
                // Runs after busy is cleared, so hiding never overlaps the guarded write.
                hide();
            };
            Action show = delegate
            {
                Form f = c.FindForm();
                if (f == null) return;
                // Built on first typing and added to the form rather than to the combo's
                // container, so it can lie over any other control on the form.
                if (list == null)
                {
                    list = new ListBox
                    {
                        Font = c.Font, IntegralHeight = true,
                        BorderStyle = BorderStyle.FixedSingle, Visible = false, TabStop = false
                    };
                    list.MouseClick += delegate(object s, MouseEventArgs e)
                    {
                        int i = list.IndexFromPoint(e.Location);
                        // Focus goes back to the combo so the user can keep typing after a mouse
                        // pick.
                        if (i >= 0) { choose(((Pick)list.Items[i]).Item); c.Focus(); }
                    };
                    f.Controls.Add(list);
                }
                // Matching is a case-insensitive substring test on the trimmed text, so "cash"
                // finds "Petty Cash". Blank text leaves the list empty, and the list then hides.
                string q = c.Text.Trim().ToLowerInvariant();
                list.BeginUpdate();
                list.Items.Clear();
                if (q != string.Empty)
                    foreach (object it in c.Items)
                    {
                        string t = c.GetItemText(it);
                        if (t.ToLowerInvariant().Contains(q)) list.Items.Add(new Pick { Item = it, Text = t });
                        // Stops at 200 matches to keep each rebuild short on long item lists.
                        if (list.Items.Count >= 200) break;
                    }
                list.EndUpdate();
                if (list.Items.Count == 0) { hide(); return; }
                list.SelectedIndex = 0;
                // The combo's bottom-left corner goes from its parent's coordinates to screen
                // coordinates and then to form coordinates, because the list is a child of the
                // form.
                Point at = f.PointToClient(c.Parent.PointToScreen(new Point(c.Left, c.Bottom)));
                int rows = Math.Min(10, list.Items.Count);
                // At most 10 rows are shown, plus 6 pixels for the border. The width is the combo
                // width, but never below Ui.S(260). With 3 matches and ItemHeight 17 the height is
                // 57.
                list.SetBounds(at.X, at.Y, Math.Max(c.Width, Ui.S(260)), list.ItemHeight * rows + 6);
                // When the list would run past the form's bottom edge, it is moved to end at the
                // combo's top, and never above the form's top edge.
                if (list.Bottom > f.ClientSize.Height)
                    list.Top = Math.Max(0, f.PointToClient(c.Parent.PointToScreen(new Point(c.Left, c.Top))).Y - list.Height);
                list.Visible = true;
                list.BringToFront();
            };
            c.TextUpdate += delegate { if (!busy) show(); };
            c.PreviewKeyDown += delegate(object s, PreviewKeyDownEventArgs e)
            {
                if (!open()) return;
                // Enter or Tab takes the highlighted match; the key is not consumed here.
                if (e.KeyCode == Keys.Return || e.KeyCode == Keys.Tab) choose(((Pick)list.SelectedItem).Item);
                // Marking these keys as input keys sends them to KeyDown instead of letting the
                // form use them, for example Escape as the dialog's Cancel.
                if (e.KeyCode == Keys.Down || e.KeyCode == Keys.Up || e.KeyCode == Keys.Escape)
                    e.IsInputKey = true;
            };
            c.KeyDown += delegate(object s, KeyEventArgs e)
            {
                if (!open()) return;
                // Up and Down stop at the first and last rows rather than wrapping around.
                if (e.KeyCode == Keys.Down) { list.SelectedIndex = Math.Min(list.Items.Count - 1, list.SelectedIndex + 1); e.Handled = e.SuppressKeyPress = true; }
                else if (e.KeyCode == Keys.Up) { list.SelectedIndex = Math.Max(0, list.SelectedIndex - 1); e.Handled = e.SuppressKeyPress = true; }
                else if (e.KeyCode == Keys.Escape) { hide(); e.Handled = e.SuppressKeyPress = true; }
                else if (e.KeyCode == Keys.Return) e.Handled = e.SuppressKeyPress = true;
            };
            c.Leave += delegate(object s, EventArgs e)
            {
                if (list == null || !list.Visible) return;
                // A click that is landing on the list also takes focus from the combo; the list
                // stays open so its MouseClick can make the choice.
                if (list.Focused || list.RectangleToScreen(list.ClientRectangle).Contains(Cursor.Position)) return;
                // If exactly one match remains and nothing is selected, leaving the combo takes
                // that match, e.g. typing "petty" when only "Petty Cash" contains it.
                if (list.Items.Count == 1 && c.SelectedIndex < 0) choose(((Pick)list.Items[0]).Item);
                hide();
            };
            // The combo's own dropdown and the filter list are never shown together.
            c.DropDown += delegate { hide(); };
            // The list lives in the form's Controls but is disposed together with its combo.
            c.Disposed += delegate { if (list != null) list.Dispose(); };
        }
    }

    /// <summary>Standard modal dialog: title band, table of labelled inputs, Save/Cancel.</summary>
    public class FormDialog : Form
    {
        protected TableLayoutPanel Table;
        protected Button OkButton;
        /// <summary>
        /// Runs on Save. Returning false keeps the dialog open, for example after a validation
        /// message; when it is null, Save always closes the dialog with OK.
        /// </summary>
        public Func<bool> OnSave;
        /// <summary>
        /// Unscaled width in design units; every use passes it through Ui.S.
        /// </summary>
        private readonly int _width;
        private FlowLayoutPanel _buttons;
        private Panel _host;

        public FormDialog(string title, int width = 520)
        {
            Text = title;
            Font = Ui.Body;
            BackColor = Color.White;
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = false;
            MinimizeBox = false;
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.CenterParent;
            Padding = new Padding(Ui.S(18), Ui.S(14), Ui.S(18), Ui.S(14));
            _width = width;
            Table = new TableLayoutPanel { ColumnCount = 2, AutoSize = true, AutoSizeMode = AutoSizeMode.GrowAndShrink, Dock = DockStyle.Top, TabIndex = 0 };
            Table.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, Ui.S(150)));
            // The input column is the width less 190 units, so the default 520 gives 330 before
            // scaling.
            Table.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, Ui.S(width - 190)));
            // The table lives in a scrollable host, so content larger than the dialog
            // scrolls instead of being clipped.
            _host = new Panel { Dock = DockStyle.Fill, AutoScroll = true, TabIndex = 0 };
            _host.Controls.Add(Table);
            _buttons = new FlowLayoutPanel { FlowDirection = FlowDirection.RightToLeft, Dock = DockStyle.Bottom, AutoSize = true, Padding = new Padding(0, Ui.S(10), 0, 0), TabIndex = 1 };
            // The dialog closes with OK only when there is no OnSave or OnSave returns true.
            OkButton = Ui.Btn("Save", Ui.BtnKind.Primary, delegate { if (OnSave == null || OnSave()) { DialogResult = DialogResult.OK; Close(); } });
            Button cancel = Ui.Btn("Cancel", Ui.BtnKind.Secondary, delegate { DialogResult = DialogResult.Cancel; Close(); });
            _buttons.Controls.Add(cancel);   // RightToLeft: added first ⇒ rightmost
            _buttons.Controls.Add(OkButton);
            // Save comes before Cancel in tab order, even though it sits to Cancel's left.
            OkButton.TabIndex = 0; cancel.TabIndex = 1;
            AcceptButton = OkButton;
            CancelButton = cancel;
            Controls.Add(_host);
            Controls.Add(_buttons);
        }

        /// <summary>
        /// Size the dialog to its content, capped to the working area so it never runs
        /// off a small screen. When the table is taller than that allowance the table
        /// host scrolls and room for the vertical scroll bar is added.
        /// </summary>
        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            // Both panels are measured at the scaled width, so the height reflects rows wrapped at
            // that width.
            Size tableSz = Table.GetPreferredSize(new Size(Ui.S(_width), 0));
            Size btnSz = _buttons.GetPreferredSize(new Size(Ui.S(_width), 0));
            int w = Math.Max(Ui.S(_width), tableSz.Width) + Padding.Horizontal;
            int wantH = tableSz.Height + btnSz.Height + Padding.Vertical + Ui.S(8);
            Rectangle work = Screen.FromPoint(Cursor.Position).WorkingArea;
            // Uses the larger of the measured window frame and one computed from system metrics
            // plus Ui.S(8), so the cap still leaves room for the frame if the measurement comes
            // out small.
            int chrome = Math.Max(Height - ClientSize.Height, SystemInformation.CaptionHeight + 2 * SystemInformation.FixedFrameBorderSize.Height + Ui.S(8));
            // E.g. a working area 1040 high, a frame of 39 and Ui.S(16) of 16 leave 985 for the
            // client area.
            int capH = work.Height - chrome - Ui.S(16);
            if (wantH > capH)
            {
                wantH = capH;
                // The host will show a vertical scroll bar, so the client area is widened by its
                // width to keep the inputs from being covered.
                w += SystemInformation.VerticalScrollBarWidth;
            }
            ClientSize = new Size(w, wantH);
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            // Draws a 4-pixel gradient strip along the top edge; a client area narrower than 2
            // pixels is skipped.
            if (ClientSize.Width < 2) return;
            using (var b = new System.Drawing.Drawing2D.LinearGradientBrush(new Rectangle(0, 0, ClientSize.Width, Ui.S(4)), Gfx.Pill1, Gfx.Pill2, 0f))
                e.Graphics.FillRectangle(b, 0, 0, ClientSize.Width, Ui.S(4));
        }

        /// <summary>Clamp the dialog onto the working area of its screen.</summary>
        protected override void OnShown(EventArgs e)
        {
            base.OnShown(e);
            Rectangle wa = Screen.FromControl(this).WorkingArea;
            // E.g. with a working area from 0 to 1920, a 600-wide dialog at Left 1500 moves to
            // 1320. Left is clamped last, so a dialog wider than the area aligns to its left edge.
            int x = Math.Max(wa.Left, Math.Min(Left, wa.Right - Width));
            int y = Math.Max(wa.Top, Math.Min(Top, wa.Bottom - Height));
            if (x != Left || y != Top) Location = new Point(x, y);
        }
        public void SetOkText(string t) { OkButton.Text = t; }

        /// <summary>
        /// Adds a muted label in the left column and the control in the right. The control's
        /// TabIndex is the control count after the label is added, so inputs are tabbed in the
        /// order they were added. TextBox and ComboBox widths are set to the input column less
        /// Ui.S(10). The control is returned so callers can keep a reference to it.
        /// </summary>
        public T Row<T>(string label, T c) where T : Control
        {
            // A muted label must never take the tab stop away from the input beside it.
            Label l = Ui.Lbl(label, null, Ui.Muted);
            l.TabStop = false;
            Table.Controls.Add(l);
            c.TabIndex = Table.Controls.Count;
            if (c is TextBox || c is ComboBox)
                c.Width = Table.ColumnStyles[1].Width > 0 ? (int)Table.ColumnStyles[1].Width - Ui.S(10) : c.Width;
            Table.Controls.Add(c);
            return c;
        }

        public void Note(string text)
        {
            // Spans both columns and wraps at their combined width.
            Label l = new Label { Text = text, AutoSize = true, ForeColor = Ui.Muted, MaximumSize = new Size((int)(Table.ColumnStyles[0].Width + Table.ColumnStyles[1].Width), 0), Margin = new Padding(Ui.S(3), Ui.S(8), Ui.S(3), Ui.S(4)) };
            Table.Controls.Add(l);
            Table.SetColumnSpan(l, 2);
        }
    }

    /// <summary>Voucher list filtered by voucher type with double-entry detail.</summary>
    public class VoucherListPage : Page
    {
        private DataGridView _grid;
        private ComboBox _type;
        private NepDateBox _from, _to;
        private TextBox _search;
        private Label _total;
        /// <summary>
        /// Set once the date filters have been filled from the session's fiscal year, so later
        /// refreshes keep dates the user has changed; ResetDates clears it.
        /// </summary>
        private bool _datesSet;

        public VoucherListPage() : base("Vouchers", "Journal, Receipt, Payment and Contra vouchers. Sales and purchase vouchers are created automatically from bills.")
        {
            FlowLayoutPanel tb = Ui.Flow(DockStyle.Top);
            tb.Controls.Add(Ui.Btn("+ Journal (F5)", Ui.BtnKind.Primary, delegate { New("JV"); }));
            tb.Controls.Add(Ui.Btn("+ Receipt (F6)", Ui.BtnKind.Success, delegate { New("RV"); }));
            tb.Controls.Add(Ui.Btn("+ Payment (F7)", Ui.BtnKind.Secondary, delegate { New("PV"); }));
            tb.Controls.Add(Ui.Btn("+ Contra (F8)", Ui.BtnKind.Secondary, delegate { New("CV"); }));
            tb.Controls.Add(Ui.Btn("Open", Ui.BtnKind.Secondary, delegate { Open(); }));
            tb.Controls.Add(Ui.Btn("Print", Ui.BtnKind.Secondary, delegate { long id = Ui.SelectedId(_grid); if (id > 0) Ui.PrintMenu(this, () => AccountReports.VoucherDoc(VoucherService.Load(id))); }));
            tb.Controls.Add(Ui.Btn("Delete", Ui.BtnKind.Danger, delegate { Delete(); }));
            FlowLayoutPanel filt = Ui.Flow(DockStyle.Top);
            filt.Controls.Add(Ui.Lbl("Type:"));
            _type = Ui.Combo(120, false);
            // The Tag of each item is the type code sent to VoucherService.List, with "ALL" for
            // every type.
            _type.Items.AddRange(new object[] { new Item(0, "All", "ALL"), new Item(0, "Journal", "JV"), new Item(0, "Receipt", "RV"), new Item(0, "Payment", "PV"), new Item(0, "Contra", "CV"), new Item(0, "Sales", "SV"), new Item(0, "Purchase", "PU") });
            _type.SelectedIndex = 0;
            filt.Controls.Add(_type);
            filt.Controls.Add(Ui.Lbl("From:"));
            _from = new NepDateBox(true);
            filt.Controls.Add(_from);
            filt.Controls.Add(Ui.Lbl("To:"));
            _to = new NepDateBox(true);
            filt.Controls.Add(_to);
            filt.Controls.Add(Ui.Lbl("Search:"));
            _search = Ui.Txt(150);
            filt.Controls.Add(_search);
            filt.Controls.Add(Ui.Btn("Show", Ui.BtnKind.Primary, delegate { Ui.Try(LoadList); }));
            _grid = Ui.Grid();
            _grid.CellDoubleClick += delegate(object s, DataGridViewCellEventArgs e) { if (e.RowIndex >= 0) Open(); };
            _total = new Label { Dock = DockStyle.Bottom, Height = Ui.S(32), TextAlign = ContentAlignment.MiddleRight, Font = Ui.F(10.5f, FontStyle.Bold) };
            // Docked controls added later take their edge first, so the toolbar is topmost, the
            // filters lie under it, the total sits at the bottom and the grid card fills the rest.
            Body.Controls.Add(Ui.CardPanel(_grid));
            Body.Controls.Add(_total);
            Body.Controls.Add(filt);
            Body.Controls.Add(tb);
        }

        public override bool HandleKey(Keys k)
        {
            if (k == Keys.F5) { New("JV"); return true; }
            if (k == Keys.F6) { New("RV"); return true; }
            if (k == Keys.F7) { New("PV"); return true; }
            if (k == Keys.F8) { New("CV"); return true; }
            return false;
        }

        public override void RefreshData()
        {
            // With no fiscal year in the session, the dates are left as they are and the list
            // still loads.
            if (App.Session.Fy != null && !_datesSet)
            {
                _from.Value = App.Session.Fy.Start;
                _to.Value = App.Session.Fy.End;
                _datesSet = true;
            }
            LoadList();
        }

        public void ResetDates() { _datesSet = false; }

        private void LoadList()
        {
            DataTable dt = VoucherService.List(null, _from.Value, _to.Value, (string)((Item)_type.SelectedItem).Tag, _search.Text);
            // The AD column is dropped before binding, so the grid does not show it.
            dt.Columns.Remove("AD");
            _grid.DataSource = dt;
            double tot = 0;
            // A null amount counts as zero; amounts of 100, null and 250.5 give a total of 350.5.
            foreach (DataRow r in dt.Rows) tot += r["Amount"] is DBNull ? 0 : Convert.ToDouble(r["Amount"]);
            _total.Text = dt.Rows.Count + " vouchers     Total: Rs " + Ui.N(tot) + "  ";
        }

        private void New(string type)
        {
            if (App.Session.Fy == null) { Ui.Warn("Select or create a fiscal year first."); return; }
            // An id of 0 opens a new voucher of the given type. The list reloads whether the
            // dialog was saved or cancelled.
            using (VoucherForm f = new VoucherForm(0, type)) f.ShowDialog(this);
            LoadList();
        }

        private void Open()
        {
            long id = Ui.SelectedId(_grid);
            if (id == 0) return;
            Voucher v = VoucherService.Load(id);
            // A cancellation reversal is shown as the cancelled bill itself.
            if (v.CancelOf.HasValue)
            {
                // RefreshData rather than LoadList, so dates are refilled too if ResetDates was
                // called while the bill was open.
                ReportView.OpenInvoice(this, v.CancelOf.Value);
                RefreshData();
                return;
            }
            if (v.InvoiceId.HasValue)
            {
                // The bill's type code decides which form opens it.
                string bt = (string)App.Db.Scalar("SELECT inv_type FROM invoices WHERE id=?", v.InvoiceId.Value);
                // A bill entered under another fiscal year is opened under that year,
                // whatever the session is set to now.
                FiscalYear sessionFy = App.Session.Fy;
                // The session's fiscal year is switched to the voucher's year while the form is
                // open, and the finally block restores it even if the form throws.
                App.Session.Fy = FiscalYearService.Get(v.FyId);
                try
                {
                    // SR and PR bills open in the return form and every other bill type in the
                    // invoice form; both are told whether that fiscal year is closed.
                    if (bt == "SR" || bt == "PR")
                        using (ReturnForm f = new ReturnForm(bt, v.InvoiceId.Value, App.Session.Fy.Closed)) f.ShowDialog(this);
                    else
                        using (InvoiceForm f = new InvoiceForm(bt, v.InvoiceId.Value, App.Session.Fy.Closed)) f.ShowDialog(this);
                }
                finally { App.Session.Fy = sessionFy; }
            }
            else using (VoucherForm f = new VoucherForm(id, v.Type)) f.ShowDialog(this);
            LoadList();
        }

        private void Delete()
        {
            long id = Ui.SelectedId(_grid);
            if (id == 0) return;
            Voucher v = VoucherService.Load(id);
            // Vouchers tied to a bill, or to a bill's cancellation, are never deleted from here.
            if (v.InvoiceId.HasValue || v.CancelOf.HasValue) { Ui.Warn("This voucher belongs to a bill. Cancel or edit the bill instead."); return; }
            if (!Ui.Confirm("Delete " + Voucher.TypeName(v.Type) + " voucher " + v.No + " (Rs " + Ui.N(v.TotalDr) + ")? This cannot be undone (a copy is kept in the Audit Trail).")) return;
            // The list reloads only when Ui.Try reports that the delete ran without error.
            if (Ui.Try(delegate { VoucherService.Delete(id); })) LoadList();
        }
    }
}

/*
 * List pages for parties and products, built on the same pattern. A grid is fed by a service List
 * call that takes the search text, a filter combo and a show-inactive checkbox, and every change
 * to those re-queries at once. New and edit go through Editors, and the grid reloads only when the
 * editor returns a positive value. F5 reaches a blank editor through HandleKey. ProductPage also
 * rebuilds its category combo after edits and colours low or negative stock.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Windows.Forms;
using Zenretra.Core;

namespace Zenretra.UI
{
    public class PartyPage : Page
    {
        private DataGridView _grid;
        private TextBox _search;
        private ComboBox _type;
        private CheckBox _inactive;

        public PartyPage()
            : base("Parties", "Customers and suppliers. Each party gets its own ledger (Sundry Debtors / Creditors). 'Cash Sales' and 'Cancelled' are built-in.")
        {
            _grid = Ui.Grid();
            // Double-clicks on the header row (index -1) are ignored.
            _grid.CellDoubleClick += delegate(object s, DataGridViewCellEventArgs e) { if (e.RowIndex >= 0) Open(Ui.SelectedId(_grid)); };

            FlowLayoutPanel bar = Ui.Flow(DockStyle.Top);
            bar.Controls.Add(Ui.Btn("+ New Party  (F5)", Ui.BtnKind.Primary, delegate { Open(0); }));
            bar.Controls.Add(Ui.Btn("Import from Excel", Ui.BtnKind.Secondary, delegate
            {
                using (ImportForm imp = new ImportForm(false))
                    if (imp.ShowDialog(this) == DialogResult.OK) RefreshData();
            }));
            bar.Controls.Add(Ui.Btn("Edit / View", Ui.BtnKind.Secondary, delegate { Open(Ui.SelectedId(_grid)); }));
            bar.Controls.Add(Ui.Btn("Deactivate / Activate", Ui.BtnKind.Secondary, delegate { Toggle(); }));
            bar.Controls.Add(Ui.Btn("Statement", Ui.BtnKind.Secondary, delegate
            {
                long id = Ui.SelectedId(_grid);
                MainForm m = MainForm.Instance;
                // Needs both a selected party and a live main window, which hosts the statement.
                if (id > 0 && m != null) m.OpenPartyStatement(id);
            }));
            bar.Controls.Add(Ui.Lbl("   Search:"));
            _search = Ui.Txt(200);
            _search.TextChanged += delegate { RefreshData(); };
            bar.Controls.Add(_search);
            bar.Controls.Add(Ui.Lbl("Type:"));
            _type = Ui.Combo(110, false);
            // These strings go to PartyService.List unchanged as the type filter; index 0 selects
            // "All" before the change handler is attached.
            _type.Items.AddRange(new object[] { "All", "Customer", "Supplier", "Both" });
            _type.SelectedIndex = 0;
            _type.SelectedIndexChanged += delegate { RefreshData(); };
            bar.Controls.Add(_type);
            _inactive = new CheckBox { Text = "Show inactive", AutoSize = true, Margin = new Padding(Ui.S(10), Ui.S(9), 0, 0) };
            _inactive.CheckedChanged += delegate { RefreshData(); };
            bar.Controls.Add(_inactive);

            Body.Controls.Add(Ui.CardPanel(_grid));
            Body.Controls.Add(bar);
        }

        public override bool HandleKey(Keys k)
        {
            if (k == Keys.F5) { Open(0); return true; }
            return false;
        }

        public override void RefreshData()
        {
            // The search box refreshes on every keystroke, so each character typed runs a new
            // query.
            _grid.DataSource = PartyService.List(_search.Text, (string)_type.SelectedItem, _inactive.Checked);
        }

        private void Toggle()
        {
            long id = Ui.SelectedId(_grid);
            if (id == 0) return;
            DataRow r = PartyService.Get(id);
            // The active flag is read as an integer; 1 means active, and any other value is
            // treated as inactive.
            bool act = Convert.ToInt64(r["active"]) == 1;
            if (!Ui.Confirm((act ? "Deactivate" : "Activate") + " party '" + r["name"] + "'?" +
                (act ? "\nInactive parties are hidden from new bills but kept in history." : ""))) return;
            if (Ui.Try(delegate { PartyService.SetActive(id, !act); })) RefreshData();
        }

        private void Open(long id)
        {
            // New parties open with "Customer" preselected; the list reloads only for a positive
            // return.
            if (Editors.Party(this, id, "Customer") > 0) RefreshData();
        }
    }

    public class ProductPage : Page
    {
        private DataGridView _grid;
        private TextBox _search;
        private ComboBox _cat;
        private CheckBox _inactive;
        /// <summary>
        /// Set while the category combo is rebuilt. Clearing and reselecting items fires
        /// SelectedIndexChanged, and this flag makes those nested RefreshData calls return early.
        /// </summary>
        private bool _loadingCats;

        public ProductPage()
            : base("Products", "Products you buy and sell. VAT 13% = taxable, 0% = exempt. Stock is updated by bills automatically.")
        {
            _grid = Ui.Grid();
            _grid.CellDoubleClick += delegate(object s, DataGridViewCellEventArgs e) { if (e.RowIndex >= 0) Open(Ui.SelectedId(_grid)); };
            // Colours the Current Stock cell red and bold when stock is negative or at or below a
            // positive minimum. For example, stock 3 with min 5 is flagged, and stock 0 with min 0
            // is not. The cell names must match the columns ProductService.List returns.
            _grid.CellFormatting += (s, e) =>
            {
                if (e.RowIndex < 0 || _grid.Columns[e.ColumnIndex].Name != "Current Stock") return;
                DataGridViewRow row = _grid.Rows[e.RowIndex];
                double stock = Convert.ToDouble(row.Cells["Current Stock"].Value);
                double low = Convert.ToDouble(row.Cells["Min Stock"].Value);
                if (stock < 0 || (low > 0 && stock <= low))
                {
                    e.CellStyle.ForeColor = Ui.Danger;
                    e.CellStyle.Font = Ui.Bold;
                }
            };

            FlowLayoutPanel bar = Ui.Flow(DockStyle.Top);
            bar.Controls.Add(Ui.Btn("+ New Product  (F5)", Ui.BtnKind.Primary, delegate { Open(0); }));
            bar.Controls.Add(Ui.Btn("Import from Excel", Ui.BtnKind.Secondary, delegate
            {
                using (ImportForm imp = new ImportForm(true))
                    if (imp.ShowDialog(this) == DialogResult.OK) RefreshData();
            }));
            bar.Controls.Add(Ui.Btn("Edit / View", Ui.BtnKind.Secondary, delegate { Open(Ui.SelectedId(_grid)); }));
            bar.Controls.Add(Ui.Btn("Deactivate / Activate", Ui.BtnKind.Secondary, delegate { Toggle(); }));
            bar.Controls.Add(Ui.Lbl("   Search:"));
            _search = Ui.Txt(200);
            _search.TextChanged += delegate { RefreshData(); };
            bar.Controls.Add(_search);
            bar.Controls.Add(Ui.Lbl("Category:"));
            _cat = Ui.Combo(150, false);
            _cat.SelectedIndexChanged += delegate { RefreshData(); };
            bar.Controls.Add(_cat);
            _inactive = new CheckBox { Text = "Show inactive", AutoSize = true, Margin = new Padding(Ui.S(10), Ui.S(9), 0, 0) };
            _inactive.CheckedChanged += delegate { RefreshData(); };
            bar.Controls.Add(_inactive);

            Body.Controls.Add(Ui.CardPanel(_grid));
            Body.Controls.Add(bar);
        }

        public override bool HandleKey(Keys k)
        {
            if (k == Keys.F5) { Open(0); return true; }
            return false;
        }

        private void LoadCategories()
        {
            _loadingCats = true;
            // The current choice is kept and restored if that category still exists; otherwise the
            // filter falls back to "All".
            string sel = _cat.SelectedItem as string;
            _cat.Items.Clear();
            _cat.Items.Add("All");
            foreach (string c in ProductService.Categories()) _cat.Items.Add(c);
            _cat.SelectedItem = sel != null && _cat.Items.Contains(sel) ? sel : "All";
            _loadingCats = false;
        }

        public override void RefreshData()
        {
            if (_loadingCats) return;
            // The combo starts empty, so categories are loaded on the first refresh. The query
            // below then runs once with the restored selection.
            if (_cat.Items.Count == 0) LoadCategories();
            _grid.DataSource = ProductService.List(_search.Text, _cat.SelectedItem as string, _inactive.Checked);
        }

        private void Toggle()
        {
            long id = Ui.SelectedId(_grid);
            if (id == 0) return;
            DataRow r = ProductService.Get(id);
            bool act = Convert.ToInt64(r["active"]) == 1;
            if (!Ui.Confirm((act ? "Deactivate" : "Activate") + " product '" + r["name"] + "'?")) return;
            ProductService.SetActive(id, !act);
            RefreshData();
        }

        private void Open(long id)
        {
            // An edit may add or rename a category, so the combo is rebuilt before the grid.
            if (Editors.Product(this, id) > 0) { LoadCategories(); RefreshData(); }
        }
    }
}

/*
 * Builds the add and edit dialogs for parties and products, plus the searchable product and ledger
 * pickers used by voucher screens. Party and Product each lay out a FormDialog and prefill it from
 * the stored row when an id is given. Each one's OnSave writes the record and its extra settings
 * in one database transaction, then returns the saved id, or 0 on cancel. The pickers hand a
 * Picker a delegate that builds their lookup table. The product table is cached per database
 * object and Revision, and every caller receives a copy.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Windows.Forms;
using Zenretra.Core;

namespace Zenretra.UI
{
    /// <summary>Shared master-dialog helpers: party / product quick-add forms and the searchable pickers.</summary>
    public static class Editors
    {
        /// <summary>Customer/supplier quick-add; returns the party id (0 = cancelled).</summary>
        public static long Party(IWin32Window owner, long id, string defaultType = "Customer")
        {
            // An id of 0 or less means a new party, and the form stays at its defaults.
            DataRow row = id > 0 ? PartyService.Get(id) : null;
            // Any party_kind other than "Normal" marks a system party, which gets its identity and
            // balance fields locked further down.
            bool system = row != null && (string)row["party_kind"] != "Normal";
            // The save handler sets this through its closure; it is returned only when the dialog
            // closes with OK.
            long saved = 0;
            using (FormDialog d = new FormDialog(row == null ? "New Party" : "Edit Party" + (system ? " (system party)" : string.Empty), 520))
            {
                TextBox tbName = d.Row<TextBox>("Party name *", Ui.Txt(200));
                ComboBox cmbType = d.Row<ComboBox>("Party type *", Ui.Combo(200, false));
                cmbType.Items.AddRange(new object[]{ "Customer", "Supplier", "Both" });
                cmbType.SelectedItem = defaultType;
                TextBox tbPan = d.Row<TextBox>("PAN / VAT No.", Ui.Txt(200));
                tbPan.MaxLength = 9;
                TextBox tbAddr = d.Row<TextBox>("Address", Ui.Txt(200));
                TextBox tbMob = d.Row<TextBox>("Mobile", Ui.Txt(200));
                TextBox tbEmail = d.Row<TextBox>("Email", Ui.Txt(200));
                TextBox tbOb = d.Row<TextBox>("Opening balance", Ui.Txt(200));
                tbOb.TextAlign = HorizontalAlignment.Right;
                tbOb.Text = "0.00";
                ComboBox cmbDc = d.Row<ComboBox>("Balance type", Ui.Combo(200, false));
                cmbDc.Items.AddRange(new object[]{ "Dr", "Cr" });
                cmbDc.SelectedIndex = 0;
                TextBox tbDays = d.Row<TextBox>("Credit days", Ui.Txt(200));
                tbDays.TextAlign = HorizontalAlignment.Right;
                tbDays.Text = "0";
                TextBox tbLimit = d.Row<TextBox>("Credit limit (Rs)", Ui.Txt(200));
                tbLimit.TextAlign = HorizontalAlignment.Right;
                tbLimit.Text = "0.00";
                d.Note("PAN is optional. If entered it must be exactly 9 digits and not used by another party."
                    + "\nBalance type follows the party type (Customer/Both = Dr receivable, Supplier = Cr payable); change it only for advances."
                    + "\nCredit days / limit (0 = not used): BRANOLIO reminds you when a customer's bills are overdue or the balance is above the limit.");
                // Supplier defaults to Cr, while Customer and Both default to Dr. It runs once
                // straight away to set the starting side.
                EventHandler flip = delegate(object s, EventArgs e) { cmbDc.SelectedItem = (string)cmbType.SelectedItem == "Supplier" ? "Cr" : "Dr"; };
                cmbType.SelectedIndexChanged += flip;
                flip(null, null);
                // Only digits and control keys such as Backspace get through to the PAN box.
                tbPan.KeyPress += delegate(object s, KeyPressEventArgs e)
                {
                    if (!char.IsControl(e.KeyChar) && !char.IsDigit(e.KeyChar)) { e.Handled = true; }
                };
                if (row != null)
                {
                    tbName.Text = (string)row["name"];
                    // Setting the type fires flip, which resets Dr/Cr, so the stored balance_type
                    // must be restored afterwards, as it is below.
                    cmbType.SelectedItem = row["party_type"];
                    tbAddr.Text = row["address"] as string;
                    tbPan.Text = row["pan"] as string;
                    tbMob.Text = row["mobile"] as string;
                    tbEmail.Text = row["email"] as string;
                    tbOb.Text = Ui.N(Convert.ToDouble(row["opening_balance"]));
                    cmbDc.SelectedItem = row["balance_type"];
                    tbDays.Text = Convert.ToString(row["credit_days"]);
                    tbLimit.Text = Ui.N(Convert.ToDouble(row["credit_limit"]));
                }
                if (system) { tbName.Enabled = false; cmbType.Enabled = false; tbPan.Enabled = false; tbOb.Enabled = false; cmbDc.Enabled = false; }
                d.OnSave = delegate()
                {
                    return Ui.Try(delegate()
                    {
                        double ob = Ui.ParseNum(tbOb.Text, "Opening balance");
                        // The direction of the balance lives in Dr/Cr, so the amount itself must
                        // be zero or more.
                        if (ob < 0) { throw new BizException("Opening balance cannot be negative; use Dr/Cr instead."); }
                        int days;
                        // A blank box counts as 0 days, and text such as "abc" is rejected. All
                        // checks run before the transaction, so bad input writes nothing.
                        if (!int.TryParse(tbDays.Text.Trim() == string.Empty ? "0" : tbDays.Text.Trim(), out days)) { throw new BizException("Credit days must be a whole number."); }
                        double lim = Ui.ParseNum(tbLimit.Text, "Credit limit");
                        // Save and SetCredit share one transaction, so a party is never stored
                        // without its credit terms. A new party's id from Save feeds SetCredit.
                        App.Db.InTransaction(delegate()
                        {
                            saved = PartyService.Save(id, tbName.Text, tbAddr.Text, tbPan.Text, tbMob.Text, tbEmail.Text,
                                (string)cmbType.SelectedItem, ob, (string)cmbDc.SelectedItem);
                            PartyService.SetCredit(saved, days, lim);
                        });
                    });
                };
                return d.ShowDialog(owner) == DialogResult.OK ? saved : 0;
            }
        }

        /// <summary>Product quick-add; returns the product id (0 = cancelled).</summary>
        public static long Product(IWin32Window owner, long id)
        {
            DataRow row = id > 0 ? ProductService.Get(id) : null;
            long saved = 0;
            using (FormDialog d = new FormDialog(row == null ? "New Product" : "Edit Product", 520))
            {
                TextBox tbCode = d.Row<TextBox>("Product code *", Ui.Txt(200));
                TextBox tbName = d.Row<TextBox>("Product name *", Ui.Txt(200));
                ComboBox cmbCat = d.Row<ComboBox>("Category", Ui.Combo(200, true));
                foreach (string c in ProductService.Categories()) { cmbCat.Items.Add(c); }
                ComboBox cmbUnit = d.Row<ComboBox>("Unit", Ui.Combo(200, true));
                cmbUnit.Items.AddRange(new object[]{ "Pcs", "Kg", "Ltr", "Box", "Bag", "Dozen", "Mtr", "Set", "Pkt", "Bottle", "Roll" });
                cmbUnit.Text = "Pcs";

                TextBox tbPp = d.Row<TextBox>("Purchase price", Ui.Txt(200));
                tbPp.TextAlign = HorizontalAlignment.Right;
                tbPp.Text = "0.00";
                TextBox tbSp = d.Row<TextBox>("Sales price", Ui.Txt(200));
                tbSp.TextAlign = HorizontalAlignment.Right;
                tbSp.Text = "0.00";
                ComboBox cmbVat = d.Row<ComboBox>("VAT", Ui.Combo(200, false));
                cmbVat.Items.AddRange(new object[]{ "13% (Taxable)", "0% (Exempt)" });
                // A PAN-only company is locked to the exempt entry, and that entry's text is
                // relabelled to say why.
                cmbVat.SelectedIndex = App.PanOnlyCompany ? 1 : 0;
                if (App.PanOnlyCompany)
                {
                    cmbVat.Enabled = false;
                    cmbVat.Items[1] = "0% - company is PAN only (no VAT)";
                    cmbVat.SelectedIndex = 1;
                }
                TextBox tbOs = d.Row<TextBox>("Opening stock qty", Ui.Txt(200));
                tbOs.TextAlign = HorizontalAlignment.Right;
                tbOs.Text = "0";
                TextBox tbMin = d.Row<TextBox>("Minimum stock level", Ui.Txt(200));
                tbMin.TextAlign = HorizontalAlignment.Right;
                tbMin.Text = "0";
                TextBox tbHs = d.Row<TextBox>("HS code", Ui.Txt(200));
                tbHs.MaxLength = 20;
                CheckBox chkExp = d.Row<CheckBox>("Expiry date", new CheckBox{ Text = "This product has an expiry date", AutoSize = true });
                d.Note("Opening stock is valued at the purchase price. Choose 0% for VAT-exempt goods."
                    + (App.UseExpiry ? "\nProducts with an expiry date ask for it in purchase entry." : "\nExpiry dates are asked in purchase entry when 'Use expiry dates' is on in Settings."));
                if (row != null)
                {
                    tbCode.Text = (string)row["code"];
                    tbName.Text = (string)row["name"];
                    cmbCat.Text = row["category"] as string;
                    cmbUnit.Text = (string)row["unit"];
                    tbPp.Text = Ui.N(Convert.ToDouble(row["purchase_price"]));
                    tbSp.Text = Ui.N(Convert.ToDouble(row["sales_price"]));
                    // Any positive stored rate shows as the 13% entry, and saving writes 13 back.
                    // A PAN-only company always shows exempt.
                    cmbVat.SelectedIndex = Convert.ToDouble(row["vat_rate"]) > 0 && !App.PanOnlyCompany ? 0 : 1;
                    tbOs.Text = Ui.Q(Convert.ToDouble(row["opening_stock"]));
                    tbMin.Text = Ui.Q(Convert.ToDouble(row["min_stock"]));
                    tbHs.Text = row["hs_code"] as string;
                    chkExp.Checked = Convert.ToInt64(row["has_expiry"]) == 1;
                }
                else
                {
                    // New products are offered the next unused code from NextCode.
                    tbCode.Text = NextCode();
                }
                d.OnSave = delegate()
                {
                    return Ui.Try(delegate()
                    {
                        App.Db.InTransaction(delegate()
                        {
                            // A blank unit is saved as "Pcs". The VAT rate is 13 only for the
                            // first entry in a VAT company and 0 otherwise. The numbers are parsed
                            // as arguments, inside the transaction.
                            saved = ProductService.Save(id, tbCode.Text, tbName.Text, cmbCat.Text.Trim(),
                                cmbUnit.Text.Trim() == string.Empty ? "Pcs" : cmbUnit.Text.Trim(), Ui.ParseNum(tbPp.Text, "Purchase price"),
                                Ui.ParseNum(tbSp.Text, "Sales price"), cmbVat.SelectedIndex == 0 && !App.PanOnlyCompany ? 13 : 0,
                                Ui.ParseNum(tbOs.Text, "Opening stock"), Ui.ParseNum(tbMin.Text, "Minimum stock"));
                            // The HS code and expiry flag are written in the same transaction,
                            // right after the product, using its returned id.
                            ProductService.SetExtra(saved, tbHs.Text, chkExp.Checked);
                        });
                    });
                };
                return d.ShowDialog(owner) == DialogResult.OK ? saved : 0;
            }
        }

        private static string NextCode()
        {
            // The search starts at the product count plus one and steps upward until the code is
            // unused. For example, 12 products make the first try P0013, and P0014 is used if
            // P0013 is taken. Past 9999 the format grows to five digits, as in P10000.
            long n = App.Db.ScalarLong("SELECT COUNT(*) FROM products") + 1;
            while (App.Db.ScalarLong("SELECT COUNT(*) FROM products WHERE code=?", "P" + n.ToString("0000")) > 0) { n++; }
            return "P" + n.ToString("0000");
        }

        /// <summary>Searchable product/service pick list (code, name, unit, rates, stock). Returns the row or null.</summary>
        public static DataRow PickProduct(IWin32Window owner, string initial, string invType)
        {
            // The picker searches the Code and Product columns. Its F3 button opens a blank
            // product form, and the new id comes back to the picker.
            using (Picker p = new Picker("Select Product", ProductPickTable,
                new string[]{ "Code", "Product", "Unit", "Sales Rate", "Purchase Rate", "VAT %", "Stock" },
                new string[]{ "Code", "Product" }, initial, "+ New Product (F3)", delegate(){ return Product(owner, 0); }))
            {
                return p.ShowDialog(owner) == DialogResult.OK ? p.SelectedRow : null;
            }
        }

        /// <summary>Product lookup table for voucher grid pickers (cached until the DB's Revision changes).</summary>
        public static DataTable ProductPickTable()
        {
            // The table is rebuilt when nothing is cached yet, when App.Db is a different object,
            // as after switching company, or when its Revision has moved on.
            if (_pick == null || !ReferenceEquals(_pickDb, App.Db) || _pickRev != App.Db.Revision)
            {
                DataTable t = App.Db.Query("SELECT p.id, p.code AS Code, p.name AS Product, p.unit AS Unit, p.sales_price AS [Sales Rate], "
                    + "p.purchase_price AS [Purchase Rate], p.vat_rate AS [VAT %] FROM products p WHERE p.active=1 ORDER BY p.name");
                t.Columns.Add("Stock", typeof(double));
                foreach (DataRow r in t.Rows)
                {
                    // Stock is added with one StockService call per active product, which is why
                    // the table is cached.
                    r["Stock"] = StockService.StockNow(Convert.ToInt64(r["id"]));
                }
                _pick = t;
                _pickDb = App.Db;
                _pickRev = App.Db.Revision;
            }
            // Callers receive a copy, so filtering or editing it cannot change the cached table.
            return _pick.Copy();
        }

        /// <summary>Ledger lookup table for account voucher pickers.</summary>
        public static DataTable LedgerLookup()
        {
            // This table is not cached; each call queries again. The gkey column is returned but
            // is not among the columns PickLedger shows.
            return App.Db.Query("SELECT l.id, l.name AS Ledger, g.name AS [Group], g.system_key AS gkey "
                + "FROM ledgers l JOIN account_groups g ON g.id=l.group_id WHERE l.active=1 ORDER BY l.name");
        }

        /// <summary>Searchable ledger pick list. Returns the row or null.</summary>
        public static DataRow PickLedger(IWin32Window owner, string initial)
        {
            // Search covers both the ledger name and its group. A null button text and a null
            // callback give this picker no new-item button.
            using (Picker p = new Picker("Select Ledger", LedgerLookup, new string[]{ "Ledger", "Group" }, new string[]{ "Ledger", "Group" }, initial, null, null))
            {
                return p.ShowDialog(owner) == DialogResult.OK ? p.SelectedRow : null;
            }
        }

        private static DataTable _pick;
        private static Db _pickDb;
        /// <summary>
        /// Starting at -1 forces the first rebuild, even when the cache checks are reached with a
        /// non-null table.
        /// </summary>
        private static long _pickRev = -1;
    }
}

/*
 * Three screens read the accounting database through App.Db and the Audit helpers. The audit page
 * turns its filter controls into Category and UserId and passes them, with the dates and search
 * text, to Audit.List. The grid and the Build export both use that result, and single rows or a
 * record's history open in the shared ShowText popup. The permissions dialog loads a user's parsed
 * permission map, edits it with checkboxes and two combos, and writes a full map back through
 * Perm.Save. The bill book queries the current fiscal year's invoices for one direction, fills the
 * BS date in code, and feeds the same table to the grid and to export.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using Zenretra.Core;
using Zenretra.Reports;

namespace Zenretra.UI
{
    /// <summary>
    /// Who changed what and when - every bill, return, cancellation, voucher, master and
    /// user change, plus the logins, prints, backups and restores.
    /// </summary>
    public class AuditTrailPage : Page
    {
        /// <summary>
        /// Bound to a new Audit.List table on each refresh; its hidden id column is what
        /// Ui.SelectedId hands to ShowDetail.
        /// </summary>
        DataGridView _grid;
        /// <summary>
        /// Date range for the log, set by default to the last 30 days up to today.
        /// </summary>
        NepDateBox _from, _to;
        ComboBox _type;
        ComboBox _user;
        TextBox _search;
        Label _count;

        public AuditTrailPage()
            : base("Audit Trail",
                   "Who changed what and when: every bill, return, cancellation, voucher, party, product, ledger, user and setting change, plus " +
                   "logins, prints, backups and restores. The log cannot be changed or deleted.")
        {
            _grid = Ui.Grid();
            // RowIndex is -1 for the header row, so double-clicking a header opens nothing.
            _grid.CellDoubleClick += (s, e) => { if (e.RowIndex >= 0) ShowDetail(Ui.SelectedId(_grid)); };
            _grid.CellFormatting += (s, e) =>
            {
                // Only the Action cell is coloured: failures, cancels and deletes in bold danger
                // colour, edits in bold amber and adds in the success colour. Any other action
                // keeps the grid's default style.
                if (e.RowIndex < 0 || !_grid.Columns.Contains("Action")) return;
                string act = Convert.ToString(_grid.Rows[e.RowIndex].Cells["Action"].Value);
                if (_grid.Columns[e.ColumnIndex].Name != "Action") return;
                if (act == "CANCEL" || act == "DELETE" || act == "LOGIN FAILED" || act == "UNLOCK FAILED")
                { e.CellStyle.ForeColor = Ui.Danger; e.CellStyle.Font = Ui.Bold; }
                else if (act == "EDIT") { e.CellStyle.ForeColor = Color.FromArgb(180, 83, 9); e.CellStyle.Font = Ui.Bold; }
                else if (act == "ADD") e.CellStyle.ForeColor = Ui.Success;
            };

            var top = Ui.Flow(DockStyle.Top);
            _from = new NepDateBox(false);
            _to = new NepDateBox(false);
            _from.Value = DateTime.Today.AddDays(-30);
            _to.Value = DateTime.Today;

            _type = Ui.Combo(150);
            _type.Items.AddRange(new object[] { "All", "Changes", "Activity" });
            _type.SelectedIndex = 0;

            _user = Ui.Combo(150);
            // Item id 0 means no user filter; UserId turns it into null.
            _user.Items.Add(new Item(0, "All users"));
            foreach (DataRow r in App.Db.Query("SELECT id, username FROM users ORDER BY username").Rows)
                _user.Items.Add(new Item((long)r["id"], ((string)r["username"]).Split('#')[0]));
            _user.SelectedIndex = 0;

            _search = Ui.Txt(170);

            top.Controls.Add(Ui.Lbl("From")); top.Controls.Add(_from);
            top.Controls.Add(Ui.Lbl("To")); top.Controls.Add(_to);
            top.Controls.Add(_type);
            top.Controls.Add(_user);
            top.Controls.Add(Ui.Lbl("Search"));
            top.Controls.Add(_search);
            top.Controls.Add(Ui.Btn("Show", Ui.BtnKind.Primary, (s, e) => RefreshData()));

            var actions = Ui.Flow(DockStyle.Top);
            actions.Controls.Add(Ui.Btn("Details", Ui.BtnKind.Secondary, (s, e) => ShowDetail(Ui.SelectedId(_grid))));
            actions.Controls.Add(Ui.Btn("Export PDF", Ui.BtnKind.Secondary, (s, e) => Ui.Export(Build, ".pdf")));
            actions.Controls.Add(Ui.Btn("Export Excel", Ui.BtnKind.Secondary, (s, e) => Ui.Export(Build, ".xlsx")));
            actions.Controls.Add(Ui.Btn("Check Integrity", Ui.BtnKind.Secondary, (s, e) => CheckIntegrity()));

            // Enter in the search box refreshes just like the Show button, and SuppressKeyPress
            // stops the key from being passed on to the textbox.
            _search.KeyDown += (s, e) => { if (e.KeyCode == Keys.Return) { e.SuppressKeyPress = true; RefreshData(); } };
            _count = new Label { Dock = DockStyle.Bottom, Height = Ui.S(30), TextAlign = ContentAlignment.MiddleRight, ForeColor = Ui.Muted };

            // Docking is laid out from the last-added control backwards. The filter bar therefore
            // ends up at the very top with the action bar below it, the count sits at the bottom,
            // and the card panel added first fills the rest.
            Body.Controls.Add(Ui.CardPanel(_grid));
            Body.Controls.Add(_count);
            Body.Controls.Add(actions);
            Body.Controls.Add(top);
        }

        /// <summary>
        /// Maps the combo to the category Audit.List expects. Index 1 gives 'Change' (singular,
        /// unlike the 'Changes' caption), index 2 gives 'Activity' and anything else gives 'All'.
        /// Build compares the value with 'All' to decide whether to print a Type line.
        /// </summary>
        string Category
        {
            get { return _type.SelectedIndex == 1 ? "Change" : (_type.SelectedIndex == 2 ? "Activity" : "All"); }
        }

        /// <summary>
        /// Null means all users. It is null when nothing is selected or when the 'All users' entry
        /// (id 0) is chosen.
        /// </summary>
        long? UserId
        {
            get
            {
                var u = _user.SelectedItem as Item;
                return u == null || u.Id == 0 ? null : (long?)u.Id;
            }
        }

        public override void RefreshData()
        {
            // Binding a new table regenerates the grid's columns, so hiding id and sizing Details
            // below must run after every bind.
            DataTable t = Audit.List(_from.Value, _to.Value, Category, UserId, _search.Text);
            _grid.DataSource = t;
            if (_grid.Columns.Contains("id")) _grid.Columns["id"].Visible = false;
            if (_grid.Columns.Contains("Details"))
            {
                _grid.Columns["Details"].AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill;
                _grid.Columns["Details"].MinimumWidth = Ui.S(300);
            }
            // At 5000 rows or more the label adds a hint to narrow the dates. For example, 5000
            // rows shows the hint and 4999 does not.
            _count.Text = t.Rows.Count + " row(s)" + (t.Rows.Count >= 5000 ? " - only the latest 5000 are shown, narrow the dates" : "") + "  ";
        }

        /// <summary>
        /// Queries again with the current filters instead of reading the grid, so the export
        /// follows the controls even if Show was not pressed after they changed.
        /// </summary>
        ReportData Build()
        {
            DataTable t = Audit.List(_from.Value, _to.Value, Category, UserId, _search.Text);
            var data = new ReportData { Title = "Audit Trail", Landscape = true };
            // Only filters that differ from the defaults are printed. For example, a chosen user
            // plus the search 'vat' appends '   User: <name>   Search: vat' after the BS date
            // range.
            data.InfoLines.Add("From " + NepaliDate.ToBS(_from.Value) + " to " + NepaliDate.ToBS(_to.Value) + " BS"
                + (Category == "All" ? "" : "   Type: " + Category)
                + (UserId == null ? "" : "   User: " + _user.Text)
                + (_search.Text.Trim() == "" ? "" : "   Search: " + _search.Text.Trim()));
            // The values added to each row below must follow the order of these six columns,
            // because ReportRow takes them by position.
            data.Columns.Add(new ReportColumn("Date & Time", 1.15f, ColKind.Text));
            data.Columns.Add(new ReportColumn("User", 0.7f, ColKind.Text));
            data.Columns.Add(new ReportColumn("Action", 0.75f, ColKind.Text));
            data.Columns.Add(new ReportColumn("Record", 0.95f, ColKind.Text));
            data.Columns.Add(new ReportColumn("No / Name", 0.95f, ColKind.Text));
            data.Columns.Add(new ReportColumn("Details", 4.2f, ColKind.Text));
            foreach (DataRow r in t.Rows)
                data.Rows.Add(new ReportRow(RowKind.Normal, r["Date & Time"], r["User"], r["Action"], r["Record"], r["No / Name"], r["Details"]));
            data.FooterNote = "Printed from the BRANOLIO audit trail (cannot be changed). " + t.Rows.Count + " row(s).";
            return data;
        }

        void ShowDetail(long id)
        {
            // Non-positive ids are ignored, and an id with no audit_log row shows nothing.
            if (id <= 0) return;
            DataTable t = App.Db.Query("SELECT * FROM audit_log WHERE id=?", id);
            if (t.Rows.Count == 0) return;
            DataRow r = t.Rows[0];
            // Details entries separated by '; ' are shown one per line. The saved snapshot is
            // added only when it is present and non-empty, with bare line feeds turned into CRLF
            // because a multiline Windows Forms TextBox only breaks lines on \r\n.
            string text = "Date & time: " + r["at"] + "\r\nUser: " + r["username"] + "     Computer: " + r["computer"] +
                          "\r\nAction: " + r["action"] + "     Record: " + r["entity"] + " " + r["ref"] +
                          "\r\n\r\nDetails:\r\n" + Convert.ToString(r["details"]).Replace("; ", "\r\n") +
                          (r["snapshot"] is DBNull || Convert.ToString(r["snapshot"]) == "" ? ""
                              : "\r\n\r\nSaved copy at this time:\r\n" + Convert.ToString(r["snapshot"]).Replace("\n", "\r\n"));
            ShowText("Audit Trail - " + r["action"] + " " + r["entity"] + " " + r["ref"], text);
        }

        // ---- shared helpers: readable popup text, per-bill history, tamper check --------

        public static void ShowText(string title, string text)
        {
            // The using block disposes the form once the modal ShowDialog returns. The method is
            // static so that ShowDetail, ShowHistory and CheckIntegrity can all use it.
            using (var f = new Form())
            {
                f.Text = title;
                f.Width = Ui.S(760);
                f.Height = Ui.S(560);
                f.StartPosition = FormStartPosition.CenterParent;
                f.Font = Ui.Body;
                f.ShowInTaskbar = false;
                f.MinimizeBox = false;
                var box = new TextBox
                {
                    Multiline = true, ReadOnly = true, ScrollBars = ScrollBars.Both,
                    Dock = DockStyle.Fill, Font = new Font("Consolas", 10f), Text = text, BackColor = Color.White,
                    WordWrap = true
                };
                f.Controls.Add(box);
                f.ShowDialog();
            }
        }

        void CheckIntegrity()
        {
            List<string> problems = null;
            // If Audit.Check fails inside Ui.Try, the method stops before anything is logged or
            // shown.
            if (!Ui.Try(() => problems = Audit.Check(App.Db))) return;
            // The check writes its own log entry, so the refresh at the end can show its INTEGRITY
            // CHECK row when that row falls inside the current filters.
            Audit.Act("INTEGRITY CHECK", problems.Count == 0 ? "No problem found" : problems.Count + " problem(s) found");
            if (problems.Count == 0)
                Ui.Info("Integrity check passed.\n\nThe audit log is complete and unchanged, and every bill and voucher matches its last saved copy in the log.");
            else
                ShowText("Integrity check - problems found",
                    "These records were changed outside BRANOLIO (for example with a database tool), or log rows were removed:\r\n\r\n" + string.Join("\r\n", problems));
            RefreshData();
        }

        /// <summary>The change history of one record, shown in a popup.</summary>
        public static void ShowHistory(IWin32Window owner, string entityLike, long id, string title)
        {
            DataTable t = Audit.History(entityLike, id);
            if (entityLike == "%")
            {
                // every entity type uses its own id, so match the bill kinds only
                var only = t.Clone();
                // The result of Audit.History is dropped here. Clone keeps its schema, and the
                // query reuses the same column aliases so that ImportRow, which matches columns by
                // name, fills them. For id 42 this keeps Sales Bill 42 or Sales Return 42 but
                // drops a party or product that also has id 42.
                foreach (DataRow r in App.Db.Query("SELECT id, at AS [Date & Time], username AS [User], computer AS Computer, action AS Action, details AS Details FROM audit_log WHERE entity_id=? AND entity IN ('Sales Bill','Purchase Bill','Sales Return','Purchase Return') ORDER BY id", id).Rows)
                    only.ImportRow(r);
                t = only;
            }
            // An empty history shows a message built from the lower-cased title instead of an
            // empty popup.
            if (t.Rows.Count == 0) { Ui.Info("No history recorded for this " + title.ToLower() + " yet."); return; }
            var sb = new System.Text.StringBuilder();
            // Each entry has a header line with date, user, computer in brackets and action. Its
            // details follow one per line, indented four spaces, and a blank line separates
            // entries.
            foreach (DataRow r in t.Rows)
                sb.Append(r["Date & Time"]).Append("   ").Append(r["User"]).Append(" (").Append(r["Computer"]).Append(")   ")
                  .Append(r["Action"]).Append("\r\n    ").Append(Convert.ToString(r["Details"]).Replace("; ", "\r\n    "))
                  .Append("\r\n\r\n");
            ShowText(title + " history", sb.ToString());
        }
    }

    /// <summary>The permission checkboxes of an Accountant user (the Admin always has everything).</summary>
    public static class PermissionsDialog
    {
        public static bool Edit(IWin32Window owner, long userId)
        {
            // A missing user returns false, the same result as a cancelled dialog.
            DataTable u = App.Db.Query("SELECT username, full_name, role, perms FROM users WHERE id=?", userId);
            if (u.Rows.Count == 0) return false;
            // Admins get no dialog, so their perms value is never edited here.
            if ((string)u.Rows[0]["role"] == "Admin")
            {
                Ui.Info("The Admin (Owner) can always do everything. Permissions are set for Accountant users.");
                return false;
            }
            Dictionary<string, string> perm = Perm.Parse((string)u.Rows[0]["perms"]);
            using (var dlg = new FormDialog("Permissions - " + u.Rows[0]["username"], 640))
            {
                dlg.Note("What " + u.Rows[0]["username"] + " (Accountant) may do. The Admin (Owner) can always do everything. " +
                         "Every change is kept in the Audit Trail.");
                var boxes = new Dictionary<string, CheckBox>();
                foreach (string[] item in Perm.Items)
                {
                    // Each Perm.Items entry gives its key at [0] and its caption at [1]. The box
                    // is ticked only when the parsed value is exactly '1', and boxes keeps it
                    // under that key for the Defaults button and for saving.
                    var cb = new CheckBox { Text = item[1], AutoSize = true, Checked = perm[item[0]] == "1", Margin = new Padding(Ui.S(3), Ui.S(5), Ui.S(3), Ui.S(2)) };
                    boxes[item[0]] = cb;
                    dlg.Row("", cb);
                }
                // Each combo Item holds the stored value ('today', 'none' or 'always') in Tag, and
                // saving reads the Tag rather than the caption.
                var edit = dlg.Row("Edit / delete saved entries", Ui.Combo(360));
                edit.Items.Add(new Item(0, Perm.EditLabel("today"), "today"));
                edit.Items.Add(new Item(1, Perm.EditLabel("none"), "none"));
                edit.Items.Add(new Item(2, Perm.EditLabel("always"), "always"));
                // 'none' selects index 1 and 'always' index 2. Any other stored value, including
                // 'today', falls back to index 0.
                edit.SelectedIndex = perm["edit"] == "none" ? 1 : (perm["edit"] == "always" ? 2 : 0);
                dlg.Note("Applies to bills, returns and vouchers. A printed bill can only be changed by the Admin (or with 'any entry'), and always needs a reason. Bills are never deleted - they are cancelled.");
                var medit = dlg.Row("Change existing parties, products, ledgers", Ui.Combo(360));
                medit.Items.Add(new Item(0, Perm.MasterLabel("today"), "today"));
                medit.Items.Add(new Item(1, Perm.MasterLabel("none"), "none"));
                medit.Items.Add(new Item(2, Perm.MasterLabel("always"), "always"));
                medit.SelectedIndex = perm["medit"] == "none" ? 1 : (perm["medit"] == "always" ? 2 : 0);
                dlg.Note("Rename, PAN, rates, group, credit limit, deactivate. Needs 'Add / edit parties, products, ledgers' ticked. System ledgers (Sales, Purchase, VAT, Cash ...) and finalized opening balances can only be changed by the Admin.");
                var defaults = Ui.Btn("Default permissions", Ui.BtnKind.Secondary, (s, e) =>
                {
                    // Only the checkboxes are reset from Perm.Defaults. Both combos go to index 0,
                    // 'today', whatever the defaults map holds for edit and medit.
                    Dictionary<string, string> d = Perm.Defaults();
                    foreach (var kv in boxes) kv.Value.Checked = d[kv.Key] == "1";
                    edit.SelectedIndex = 0;
                    medit.SelectedIndex = 0;
                });
                dlg.Row("", defaults);
                dlg.OnSave = () =>
                {
                    // Starting from the defaults keeps any key without a control here in the saved
                    // map, with its default value. Ticked boxes become '1' and unticked ones '0'.
                    Dictionary<string, string> save = Perm.Defaults();
                    foreach (var kv in boxes) save[kv.Key] = kv.Value.Checked ? "1" : "0";
                    save["edit"] = (string)((Item)edit.SelectedItem).Tag;
                    save["medit"] = (string)((Item)medit.SelectedItem).Tag;
                    // Returns whether Perm.Save completed inside Ui.Try.
                    return Ui.Try(() => Perm.Save(userId, save));
                };
                // Edit returns true only when the dialog closes with OK.
                return dlg.ShowDialog(owner) == DialogResult.OK;
            }
        }
    }

    /// <summary>
    /// The Bill Book (a "materialized view" in IRD terms) - every bill and note of the
    /// fiscal year in number order, with who entered it, the print count, who printed
    /// it last and when, and whether it is still active.
    /// </summary>
    public class BillBookPage : Page
    {
        /// <summary>
        /// Bound to Data(); the hidden id is what a double-click passes to ReportView.OpenInvoice.
        /// </summary>
        DataGridView _grid;
        ComboBox _kind;

        public BillBookPage()
            : base("Bill Book (Materialized View)", "Every sales bill and credit note of the fiscal year in number order, with print count, printed time, " +
                   "who entered / printed it and whether it is active or cancelled (IRD 'materialized view' style).")
        {
            _grid = Ui.Grid();
            _grid.CellDoubleClick += (s, e) => { if (e.RowIndex >= 0) ReportView.OpenInvoice(this, Ui.SelectedId(_grid)); };
            _grid.CellFormatting += (s, e) =>
            {
                // No column check is made here, so an inactive row (cancelled bill or cancelled
                // party) gets the danger colour in every cell, not just in Active.
                if (e.RowIndex < 0 || !_grid.Columns.Contains("Active")) return;
                if (Convert.ToString(_grid.Rows[e.RowIndex].Cells["Active"].Value) == "No") e.CellStyle.ForeColor = Ui.Danger;
            };

            var actions = Ui.Flow(DockStyle.Top);
            _kind = Ui.Combo(220);
            _kind.Items.AddRange(new object[] { "Sales bills + credit notes", "Purchase bills + debit notes" });
            _kind.SelectedIndex = 0;
            // Changing the direction queries again at once; this page has no Show button.
            _kind.SelectedIndexChanged += (s, e) => RefreshData();
            actions.Controls.Add(_kind);
            actions.Controls.Add(Ui.Btn("Export PDF", Ui.BtnKind.Secondary, (s, e) => Ui.Export(Build, ".pdf")));
            actions.Controls.Add(Ui.Btn("Export Excel", Ui.BtnKind.Secondary, (s, e) => Ui.Export(Build, ".xlsx")));

            Body.Controls.Add(Ui.CardPanel(_grid));
            Body.Controls.Add(actions);
        }

        DataTable Data()
        {
            // With no fiscal year in the session, an empty table is returned, so the grid and the
            // export have no columns or rows.
            if (App.Session.Fy == null) return new DataTable();
            // Index 0 queries types 'S' and 'SR'; index 1 queries 'P' and 'PR'.
            bool sales = _kind.SelectedIndex == 0;
            // 'S' and 'P' show as Bill and any other type as Note. The invoice's own party name is
            // used when non-empty, and an empty sync status shows 'No'. Printed By is the user on
            // the highest-id PRINT audit row for this invoice among the four bill kinds. Active is
            // 'No' when the bill is cancelled or the party's kind is 'Cancelled'. Sorting by
            // inv_type lists all bills before all notes, since 'S' sorts before 'SR'.
            DataTable t = App.Db.Query(
                "SELECT i.id, f.name AS [Fiscal Year], CASE i.inv_type WHEN 'S' THEN 'Bill' WHEN 'P' THEN 'Bill' ELSE 'Note' END AS Kind, i.inv_no AS [Bill No],\n" +
                "                    COALESCE((SELECT o.inv_no FROM invoices o WHERE o.id=i.ref_invoice_id),'') AS [Ref Bill],\n" +
                "                    COALESCE(NULLIF(i.party_name,''), p.name) AS [Party], COALESCE(i.party_pan, p.pan) AS PAN, '' AS [Miti (BS)], i.inv_date AS [Date (AD)],\n" +
                "                    i.gross_amount AS Amount, i.discount AS Discount, i.taxable_amount AS [Taxable Amount], i.vat_amount AS [Tax Amount], i.grand_total AS [Total Amount],\n" +
                "                    i.payment_mode AS [Payment], CASE WHEN i.sync_status='' THEN 'No' ELSE i.sync_status END AS [Sync with IRD],\n" +
                "                    CASE WHEN i.print_count>0 THEN 'Yes' ELSE 'No' END AS [Printed], i.print_count AS [Print Count], COALESCE(i.last_print_at,'') AS [Printed Time],\n" +
                "                    COALESCE((SELECT username FROM users WHERE id=i.created_by),'') AS [Entered By],\n" +
                "                    COALESCE((SELECT a.username FROM audit_log a WHERE a.action='PRINT' AND a.entity_id=i.id AND a.entity IN ('Sales Bill','Purchase Bill','Sales Return','Purchase Return') ORDER BY a.id DESC LIMIT 1),'') AS [Printed By],\n" +
                "                    CASE WHEN i.cancelled=1 OR p.party_kind='Cancelled' THEN 'No' ELSE 'Yes' END AS Active, COALESCE(i.cancel_reason,'') AS [Cancel Reason]\n" +
                "                FROM invoices i JOIN parties p ON p.id=i.party_id JOIN fiscal_years f ON f.id=i.fy_id\n" +
                "                WHERE i.inv_type IN (?,?) AND i.fy_id=? ORDER BY i.inv_type, i.inv_date, i.id",
                sales ? "S" : "P", sales ? "SR" : "PR", App.Session.Fy.Id);
            foreach (DataRow r in t.Rows)
            {
                // The query returns an empty Miti column only so that the column exists; each
                // row's BS date is filled in here from its AD date.
                r["Miti (BS)"] = NepaliDate.ToBS(r["Date (AD)"]);
                r["Entered By"] = Convert.ToString(r["Entered By"]).Split('#')[0];
            }
            return t;
        }

        /// <summary>
        /// id is hidden after every bind, because assigning DataSource regenerates the columns.
        /// </summary>
        public override void RefreshData() { _grid.DataSource = Data(); if (_grid.Columns.Contains("id")) _grid.Columns["id"].Visible = false; }

        ReportData Build()
        {
            DataTable t = Data();
            var data = new ReportData { Title = "Bill Book (Materialized View)", FiscalYear = App.Session.Fy == null ? "" : App.Session.Fy.Name, Landscape = true };
            data.InfoLines.Add(_kind.Text);
            // cols and widths are parallel arrays of 14. Indexes 5 to 7 (Taxable, Tax and Total
            // Amount) are the money columns, and both the column kinds and the value conversion
            // depend on that range, so it must move if a column is inserted before them.
            string[] cols = { "Bill No", "Ref Bill", "Party", "PAN", "Miti (BS)", "Taxable Amount", "Tax Amount", "Total Amount", "Payment", "Print Count", "Printed Time", "Entered By", "Printed By", "Active" };
            float[] widths = { 0.8f, 0.7f, 1.6f, 0.8f, 0.8f, 0.95f, 0.8f, 0.95f, 0.6f, 0.45f, 1.05f, 0.65f, 0.65f, 0.45f };
            for (int i = 0; i < cols.Length; i++)
                data.Columns.Add(new ReportColumn(cols[i], widths[i], i >= 5 && i <= 7 ? ColKind.Money : ColKind.Text));
            foreach (DataRow r in t.Rows)
            {
                var vals = new object[cols.Length];
                for (int i = 0; i < cols.Length; i++)
                    vals[i] = (i >= 5 && i <= 7) ? (object)Convert.ToDouble(r[cols[i]]) : Convert.ToString(r[cols[i]]);
                data.Rows.Add(new ReportRow(RowKind.Normal, vals));
            }
            return data;
        }
    }
}

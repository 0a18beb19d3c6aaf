/*
 * Builds the chart-of-accounts page, with a group tree on the left and a ledger grid on the right.
 * RefreshData rebuilds the tree from the groups table and then calls LoadGrid. Selecting a tree
 * node stores its id in _groupFilter, and both that selection and typing in the search box reload
 * the grid. LoadGrid keeps ledgers in the chosen group or any of its descendants that also match
 * the search text, and shows today's balances. A ledger linked to a party opens the party editor
 * instead of the ledger dialog, and saving any dialog calls RefreshData.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Windows.Forms;
using Zenretra.Core;

namespace Zenretra.UI
{
    public class AccountsPage : Page
    {
        TreeView _tree;
        DataGridView _grid;
        TextBox _search;
        /// <summary>
        /// Id of the group chosen in the tree; 0 means no group filter, which is what the "All
        /// ledgers" node (tagged 0L) gives.
        /// </summary>
        long _groupFilter;

        public AccountsPage() : base("Chart of Accounts", "Groups and ledgers for double-entry accounting. Customer and supplier ledgers are created automatically from Parties.")
        {
            var top = Ui.Flow(DockStyle.Top);
            top.Controls.Add(Ui.Btn("+ New Ledger", Ui.BtnKind.Primary, (s, e) => EditLedger(0), 0));
            top.Controls.Add(Ui.Btn("+ New Group", Ui.BtnKind.Secondary, (s, e) => NewGroup(), 0));
            top.Controls.Add(Ui.Btn("Edit", Ui.BtnKind.Secondary, (s, e) => EditLedger(Ui.SelectedId(_grid)), 0));
            // The Delete button is added when there is no session or the session user is an admin.
            if (App.Session == null || App.Session.IsAdmin)
                top.Controls.Add(Ui.Btn("Delete", Ui.BtnKind.Danger, (s, e) => { long id = Ui.SelectedId(_grid); if (id > 0 && Ui.Confirm("Delete this ledger?") && Ui.Try(() => Accounting.DeleteLedger(id))) RefreshData(); }, 0));
            top.Controls.Add(Ui.Btn("Ledger Report", Ui.BtnKind.Secondary, (s, e) => { long id = Ui.SelectedId(_grid); if (id > 0) MainForm.Instance?.OpenLedger(id); }, 0));
            top.Controls.Add(Ui.Lbl("   Search:"));
            _search = Ui.Txt(180); _search.TextChanged += (s, e) => LoadGrid();
            top.Controls.Add(_search);

            _tree = new TreeView { Dock = DockStyle.Left, Width = Ui.S(270), Font = Ui.Body, BorderStyle = BorderStyle.None, HideSelection = false, ItemHeight = Ui.S(24) };
            _tree.AfterSelect += (s, e) => { _groupFilter = e.Node.Tag is long ? (long)e.Node.Tag : 0; LoadGrid(); };
            _grid = Ui.Grid();
            _grid.CellDoubleClick += (s, e) => { if (e.RowIndex >= 0) EditLedger(Ui.SelectedId(_grid)); };

            // Add order matters: WinForms docks the last-added control first. So the tree card
            // takes the far left, the spacer sits beside it and the grid fills the rest, and top,
            // added after split, claims the top edge before split fills.
            var split = new Panel { Dock = DockStyle.Fill };
            split.Controls.Add(Ui.CardPanel(_grid, 0));
            split.Controls.Add(new Panel { Dock = DockStyle.Left, Width = Ui.S(10), BackColor = Ui.Bg });
            var treeCard = Ui.CardPanel(_tree, 6);
            treeCard.Dock = DockStyle.Left; treeCard.Width = Ui.S(280);
            split.Controls.Add(treeCard);
            Body.Controls.Add(split);
            Body.Controls.Add(top);
        }

        public override void RefreshData()
        {
            _tree.BeginUpdate();
            _tree.Nodes.Clear();
            TreeNode all = _tree.Nodes.Add("All ledgers");
            // Boxed as a long like the group ids, so the AfterSelect handler reads it as 0 and
            // clears the filter.
            all.Tag = 0L;
            DataTable gt = Accounting.GroupsTable();
            // Two passes: the first creates a node for every group, and the second attaches each
            // node to its parent. This way a parent row listed after its child still resolves.
            var map = new Dictionary<long, TreeNode>();
            foreach (DataRow r in gt.Rows)
                map[(long)r["id"]] = new TreeNode((string)r["name"]) { Tag = (long)r["id"] };
            foreach (DataRow r in gt.Rows)
            {
                TreeNode n = map[(long)r["id"]];
                // Groups with no parent hang directly under "All ledgers".
                if (r["parent_id"] is DBNull) all.Nodes.Add(n);
                else map[(long)r["parent_id"]].Nodes.Add(n);
            }
            all.Expand();
            _tree.EndUpdate();
            // The grid reloads with the _groupFilter kept from before the rebuild.
            LoadGrid();
        }

        void LoadGrid()
        {
            List<LedgerInfo> all = Accounting.Ledgers(true);
            // group filter: selected group + all descendants
            HashSet<long> keep = null;
            if (_groupFilter > 0)
            {
                DataTable gt = Accounting.GroupsTable();
                keep = new HashSet<long> { _groupFilter };
                // Repeats passes until none adds an id, so deeper descendants are found whatever
                // the row order. Example: filter 5, with 9 under 7 and 7 under 5, and 9 listed
                // first. Pass one adds 7, pass two adds 9, and pass three adds nothing. keep.Add
                // returns false for ids already present, which ends the loop.
                bool added = true;
                while (added)
                {
                    added = false;
                    foreach (DataRow r in gt.Rows)
                        if (!(r["parent_id"] is DBNull) && keep.Contains((long)r["parent_id"]) && keep.Add((long)r["id"]))
                            added = true;
                }
            }
            Dictionary<long, double> bal = Accounting.BalancesAsOf(DateTime.Today);
            var dt = new DataTable();
            dt.Columns.Add("id", typeof(long));
            dt.Columns.Add("Ledger");
            dt.Columns.Add("Group");
            dt.Columns.Add("Nature");
            dt.Columns.Add("First-year Opening", typeof(string));
            dt.Columns.Add("Balance (today)", typeof(string));
            dt.Columns.Add("Type");
            // Search is a case-insensitive substring match on the ledger name or the group name;
            // empty text matches every ledger.
            string q = _search.Text.Trim().ToLowerInvariant();
            foreach (LedgerInfo l in all)
            {
                // keep is never null here, because it is built whenever _groupFilter > 0 earlier
                // in the same call.
                if (_groupFilter > 0 && !keep.Contains(l.GroupId)) continue;
                if (q != "" && !l.Name.ToLowerInvariant().Contains(q) && !l.GroupName.ToLowerInvariant().Contains(q)) continue;
                double b;
                // A ledger missing from the balances map gets b = 0, the TryGetValue default.
                bal.TryGetValue(l.Id, out b);
                dt.Rows.Add(l.Id, l.Name, l.GroupName, l.Nature, Accounting.DrCr(l.OpeningNetDr), Accounting.DrCr(b),
                    l.PartyId.HasValue ? "Party" : (l.SystemKey != null ? "System" : ""));
            }
            _grid.DataSource = dt;
        }

        void EditLedger(long id)
        {
            if (id > 0)
            {
                // Party-linked ledgers are edited through the party editor, and the page refreshes
                // only when that editor returns a value above 0.
                DataTable pd = App.Db.Query("SELECT party_id FROM ledgers WHERE id=?", id);
                if (pd.Rows.Count > 0 && !(pd.Rows[0][0] is DBNull))
                {
                    if (Editors.Party(this, (long)pd.Rows[0][0], "Customer") > 0) RefreshData();
                    return;
                }
            }
            // existing stays null for a new ledger; the later steps use it to tell editing from
            // creating.
            DataRow existing = id > 0 ? App.Db.Query("SELECT * FROM ledgers WHERE id=?", id).Rows[0] : null;
            using (var f = new FormDialog(id > 0 ? "Edit Ledger" : "New Ledger", 520))
            {
                TextBox name = f.Row("Ledger name *", Ui.Txt(200));
                ComboBox grp = f.Row("Under group *", Ui.Combo(200));
                foreach (DataRow g in Accounting.GroupsTable().Rows)
                {
                    string key = g["system_key"] as string;
                    // When editing, these groups stay in the list so that a ledger already under
                    // them can still be preselected.
                    if (id == 0 && (key == "DEBTORS" || key == "CREDITORS")) continue; // created only via Parties
                    grp.Items.Add(new Item((long)g["id"], (string)g["name"] + "  (" + g["nature"] + ")"));
                }
                TextBox ob = f.Row("Opening balance", Ui.Txt(200)); ob.TextAlign = HorizontalAlignment.Right; ob.Text = "0.00";
                ComboBox typ = f.Row("Dr / Cr", Ui.Combo(200)); typ.Items.AddRange(new object[] { "Dr", "Cr" }); typ.SelectedIndex = 0;
                f.Note("Opening balances are for balance-sheet ledgers (assets, liabilities, capital) at the start of using BRANOLIO.");
                if (existing != null)
                {
                    name.Text = (string)existing["name"];
                    foreach (Item it in grp.Items) if (it.Id == (long)existing["group_id"]) grp.SelectedItem = it;
                    ob.Text = Ui.N(Convert.ToDouble(existing["opening_balance"]));
                    // Matched by value against the "Dr" and "Cr" items.
                    typ.SelectedItem = existing["opening_type"];
                }
                // For an existing ledger, finalized openings lock both opening fields. A new ledger
                // gets the tree's selected group preselected; an existing one keeps its own group.
                if (OpeningService.IsFinal && existing != null)
                {
                    ob.Enabled = false; typ.Enabled = false;
                    f.Note("Opening balances are finalized. The Admin can correct them in Opening Balances (Unlock, edit, Finalize).");
                }
                else if (_groupFilter > 0 && existing == null)
                    foreach (Item it in grp.Items) if (it.Id == _groupFilter) grp.SelectedItem = it;
                // The save handler's result is whatever Ui.Try returns for the validation and save
                // below.
                f.OnSave = delegate
                {
                    return Ui.Try(delegate
                    {
                        if (grp.SelectedItem == null) throw new BizException("Select the group.");
                        // Changing the trimmed name of a system ledger asks an admin to confirm.
                        // Declining returns before SaveLedger, so nothing is saved; non-admins and
                        // unchanged names skip the prompt.
                        if (existing != null && !(existing["system_key"] is DBNull) && name.Text.Trim() != (string)existing["name"]
                            && App.Session != null && App.Session.IsAdmin
                            && !Ui.Confirm("'" + (string)existing["name"] + "' is a system ledger (BRANOLIO posts bills and reports to it).\n\n"
                                + "Rename it to '" + name.Text.Trim() + "'? Postings stay the same; only the name shown changes. "
                                + "The change is kept in the Audit Trail."))
                            return;
                        // Opening values are passed even when their fields are disabled, and then
                        // they carry the loaded values unchanged.
                        Accounting.SaveLedger(id, name.Text, ((Item)grp.SelectedItem).Id,
                            Ui.ParseNum(ob.Text, "Opening balance"), (string)typ.SelectedItem);
                    });
                };
                // The tree and grid reload only when the dialog closes with OK.
                if (f.ShowDialog(this) == DialogResult.OK) RefreshData();
            }
        }

        void NewGroup()
        {
            using (var f = new FormDialog("New Account Group", 520))
            {
                TextBox name = f.Row("Group name *", Ui.Txt(200));
                ComboBox parent = f.Row("Under group *", Ui.Combo(200));
                // Unlike the ledger dialog, every group, including the debtor and creditor groups,
                // is offered as a parent.
                foreach (DataRow g in Accounting.GroupsTable().Rows)
                    parent.Items.Add(new Item((long)g["id"], (string)g["name"] + "  (" + g["nature"] + ")"));
                if (_groupFilter > 0)
                    foreach (Item it in parent.Items) if (it.Id == _groupFilter) parent.SelectedItem = it;
                f.Note("A sub-group takes the nature (asset, liability, income, expense) of its parent group.");
                f.OnSave = delegate
                {
                    return Ui.Try(delegate
                    {
                        if (parent.SelectedItem == null) throw new BizException("Select the parent group.");
                        // Id 0 asks SaveGroup for a new group, as id 0 does for SaveLedger.
                        Accounting.SaveGroup(0, name.Text, ((Item)parent.SelectedItem).Id);
                    });
                };
                if (f.ShowDialog(this) == DialogResult.OK) RefreshData();
            }
        }
    }
}

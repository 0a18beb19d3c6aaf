/*
 * Admin screen for the company's users: the grid comes from UserService.List, and each toolbar
 * action works on the selected row through UserService (Add, SetPassword, SetActive, Delete) or
 * the PermissionsDialog, inside Ui.Try, then reloads the grid. The role is passed to
 * UserService.Add as "Admin" or "Accountant", not as the screen text "Admin (Owner)".
 */
using System;
using System.Windows.Forms;
using Zenretra.Core;

namespace Zenretra.UI
{
    /// <summary>
    /// Each toolbar action and a grid double-click lead into a private handler. Every handler
    /// except Add starts from the grid's current row through Selected and stops when no row is
    /// chosen. Data reaches the grid only through RefreshData.
    /// </summary>
    public class UsersPage : Page
    {
        /// <summary>
        /// The handlers read the current row's "Username" and "Status" cells, so the list bound
        /// here must have columns by those names.
        /// </summary>
        private DataGridView _grid;

        public UsersPage()
            : base("Users & Roles", "Up to " + UserService.MaxUsers + " users. The Admin (Owner) can do everything; an Accountant does what Permissions allow.")
        {
            _grid = Ui.Grid();
            // RowIndex is -1 for the column header. Without this check, a double-click on a header
            // would open permissions for whatever row happens to be current.
            _grid.CellDoubleClick += delegate(object s, DataGridViewCellEventArgs e) { if (e.RowIndex >= 0) Permissions(); };
            FlowLayoutPanel bar = Ui.Flow(DockStyle.Top);
            bar.Controls.Add(Ui.Btn("+ Add User", Ui.BtnKind.Primary, delegate { Add(); }));
            bar.Controls.Add(Ui.Btn("Reset Password", Ui.BtnKind.Secondary, delegate { ResetPassword(); }));
            bar.Controls.Add(Ui.Btn("Activate / Deactivate", Ui.BtnKind.Secondary, delegate { ToggleActive(); }));
            bar.Controls.Add(Ui.Btn("Permissions", Ui.BtnKind.Secondary, delegate { Permissions(); }));
            bar.Controls.Add(Ui.Btn("Delete", Ui.BtnKind.Danger, delegate { Delete(); }));
            Body.Controls.Add(Ui.CardPanel(_grid));
            Body.Controls.Add(bar);
        }

        public override void RefreshData()
        {
            // The binding is replaced as a whole on each call. The handlers call this after a
            // successful action, so the grid shows the service's state and not edits made in
            // place.
            _grid.DataSource = UserService.List();
        }

        /// <summary>Id of the selected user, or 0 after telling the user to pick one.</summary>
        private long Selected(out string name)
        {
            // A result of 0 means nothing is selected. The name then stays null, and each caller
            // must return before it uses the name.
            long id = Ui.SelectedId(_grid);
            // The name comes from CurrentRow, so it only matches the id if Ui.SelectedId reads the
            // same current row.
            name = id == 0 ? null : Convert.ToString(_grid.CurrentRow.Cells["Username"].Value);
            if (id == 0) Ui.Warn("Select a user first.");
            return id;
        }

        private void Add()
        {
            using (FormDialog d = new FormDialog("Add User", 520))
            {
                TextBox user = d.Row("Username", Ui.Txt(200));
                TextBox full = d.Row("Full name", Ui.Txt(200));
                ComboBox role = d.Row("Role", Ui.Combo(200));
                role.Items.Add("Accountant");
                role.Items.Add("Admin (Owner)");
                // Index 0, "Accountant", is the default, so making an Admin takes a deliberate
                // choice. Index 1 is mapped to the stored role "Admin" when the dialog saves.
                role.SelectedIndex = 0;
                TextBox pw = d.Row("Password", Ui.Reveal(Ui.Txt(200)));
                TextBox again = d.Row("Confirm password", Ui.Reveal(Ui.Txt(200)));
                d.Note("At least 6 characters. The user chooses their own password at the first login.");
                d.SetOkText("Add User");
                d.OnSave = delegate
                {
                    // The confirmation is compared before Ui.Try. A mismatch warns and returns
                    // false without ever calling the service.
                    if (pw.Text != again.Text) { Ui.Warn("The password and its confirmation do not match."); return false; }
                    // Only the full name is trimmed. The username and the password go to the
                    // service exactly as typed.
                    return Ui.Try(delegate { UserService.Add(user.Text, full.Text.Trim(), role.SelectedIndex == 1 ? "Admin" : "Accountant", pw.Text); });
                };
                // The grid reloads only when the dialog ends with OK. A cancelled dialog leaves it
                // as it was.
                if (d.ShowDialog(this) == DialogResult.OK) RefreshData();
            }
        }

        private void ResetPassword()
        {
            string name;
            long id = Selected(out name);
            // The handlers below repeat this guard because Selected has already warned when it
            // returns 0.
            if (id == 0) return;
            using (FormDialog d = new FormDialog("Reset Password - " + name, 520))
            {
                d.Note("Set a new password for " + name + ". They must choose their own password at the next login.");
                TextBox pw = d.Row("New password", Ui.Reveal(Ui.Txt(200)));
                TextBox again = d.Row("Confirm password", Ui.Reveal(Ui.Txt(200)));
                d.SetOkText("Reset Password");
                d.OnSave = delegate
                {
                    if (pw.Text != again.Text) { Ui.Warn("The password and its confirmation do not match."); return false; }
                    // RequireMain runs first inside the same Try. If it throws, SetPassword is
                    // never reached, and the error goes through Ui.Try like any service error.
                    return Ui.Try(delegate { UserService.RequireMain(); UserService.SetPassword(id, pw.Text, true); });
                };
                // The confirmation message and the reload follow only an OK result.
                if (d.ShowDialog(this) == DialogResult.OK) { Ui.Info("The password of " + name + " has been reset."); RefreshData(); }
            }
        }

        private void ToggleActive()
        {
            string name;
            long id = Selected(out name);
            if (id == 0) return;
            // The current state is read from the grid text and not from the service. Any Status
            // other than exactly "Active" counts as inactive, so the toggle then activates the
            // user.
            bool active = Convert.ToString(_grid.CurrentRow.Cells["Status"].Value) == "Active";
            // The question matches the direction of the change. Answering no returns without
            // calling the service.
            if (!Ui.Confirm(active ? "Deactivate " + name + "? They can no longer log in." : "Activate " + name + " again?")) return;
            // The grid reloads only when Ui.Try reports success, so a refused change leaves the
            // shown status as it was.
            if (Ui.Try(delegate { UserService.SetActive(id, !active); })) RefreshData();
        }

        private void Permissions()
        {
            string name;
            long id = Selected(out name);
            if (id == 0) return;
            // This is also the double-click path. PermissionsDialog.Edit's result decides whether
            // the grid reloads.
            if (PermissionsDialog.Edit(this, id)) RefreshData();
        }

        private void Delete()
        {
            string name;
            long id = Selected(out name);
            if (id == 0) return;
            // Nothing is deleted unless the user confirms.
            if (!Ui.Confirm("Delete the user " + name + "?\n\nThe audit trail keeps their entries, and the username becomes free again.")) return;
            if (Ui.Try(delegate { UserService.Delete(id); })) RefreshData();
        }
    }
}

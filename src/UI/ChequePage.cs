/*
 * Lists cheques from ChequeService filtered by the status chosen in the combo, and lets the user
 * clear, bounce or undo the selected one. Each action reads the grid's selected id, calls the
 * matching ChequeService method inside Ui.Try, and on success reloads the grid and asks MainForm
 * to refresh its notifications. RefreshData is the single reload path: it rebinds the grid and
 * recomputes the pending totals in the bottom label.
 */
using System;
using System.Data;
using System.Windows.Forms;
using Zenretra.Core;

namespace Zenretra.UI
{
    // Cheques received and issued: cleared when the bank credits / debits the account, or marked bounced.
    public class ChequePage : Page
    {
        DataGridView _grid;
        ComboBox _status;
        Label _total;

        public ChequePage()
            : base("Cheque Register", "Cheques received and issued that are not cash yet. Clear them when the bank credits / debits the account, or mark them bounced. " +
                "Valid " + ChequeService.ValidMonths + " months from the cheque date.")
        {
            var bar = Ui.Flow(DockStyle.Top);
            bar.Controls.Add(Ui.Lbl("Show:", null));
            _status = Ui.Combo(130);
            _status.Items.AddRange(new object[] { "Pending", "Cleared", "Bounced", "All" });
            _status.SelectedIndex = 0;
            // Changing the filter reloads at once; index 0 (Pending) is set before this handler is
            // attached, so the constructor itself triggers no reload.
            _status.SelectedIndexChanged += delegate { RefreshData(); };
            bar.Controls.Add(_status);
            bar.Controls.Add(Ui.IconBtn("\uE73E", "Cleared by Bank", Ui.BtnKind.Success, delegate { DoClear(); }));
            bar.Controls.Add(Ui.IconBtn("\uE7BA", "Bounced / Cancelled", Ui.BtnKind.Danger, delegate { DoBounce(); }));
            bar.Controls.Add(Ui.Btn("Undo", Ui.BtnKind.Secondary, delegate { DoUndo(); }, 0));

            _grid = Ui.Grid();
            _grid.CellFormatting += delegate(object s, DataGridViewCellFormattingEventArgs e)
            {
                // Skips header cells and the time before a table with a Status column is bound;
                // bounced rows turn red, cleared rows green, and pending rows keep the default
                // colour.
                if (e.RowIndex < 0 || !_grid.Columns.Contains("Status")) return;
                string st = Convert.ToString(_grid.Rows[e.RowIndex].Cells["Status"].Value);
                if (st == "Bounced") e.CellStyle.ForeColor = Ui.Danger;
                else if (st == "Cleared") e.CellStyle.ForeColor = Ui.Success;
            };
            // Double-clicking any row opens the clear dialog for the selected cheque.
            _grid.CellDoubleClick += delegate { DoClear(); };

            _total = new Label { Dock = DockStyle.Bottom, Height = Ui.S(30), TextAlign = System.Drawing.ContentAlignment.MiddleRight, Font = Ui.Bold };

            // Docked controls lay out in reverse order of adding, so the toolbar added last takes
            // the top edge, the total label the bottom, and the card fills the rest.
            Body.Controls.Add(Ui.CardPanel(_grid, 0));
            Body.Controls.Add(_total);
            Body.Controls.Add(bar);
        }

        public override void RefreshData()
        {
            DataTable d = ChequeService.List(_status.SelectedItem as string);
            _grid.DataSource = d;
            // Only Pending rows count, so with the Cleared or Bounced filter both totals are zero;
            // any Type other than Received adds to issued. Example: pending received 5000 and 2000
            // plus issued 1500 shows received 7000, issued 1500.
            double recv = 0, iss = 0;
            foreach (DataRow r in d.Rows)
                if ((string)r["Status"] == "Pending")
                {
                    if ((string)r["Type"] == "Received") recv += Convert.ToDouble(r["Amount"]);
                    else iss += Convert.ToDouble(r["Amount"]);
                }
            _total.Text = "Pending: received Rs " + Ui.N(recv) + "     issued Rs " + Ui.N(iss) + "   ";
        }

        /// <summary>
        /// Returns 0 when no row is selected, which every action treats as nothing to do.
        /// </summary>
        long Sel() { return Ui.SelectedId(_grid); }

        void DoClear()
        {
            long id = Sel();
            if (id == 0) return;
            ChequeDetail cheque = ChequeService.Detail(id);
            using (var dlg = new FormDialog("Cheque cleared by bank", 500))
            {
                NepDateBox date = dlg.Row("Clearing date (BS)", new NepDateBox(true));
                // Defaults to the later of today and the cheque date, so a post-dated cheque
                // starts on its own date.
                date.Value = DateTime.Today < cheque.Date ? cheque.Date : DateTime.Today;
                ComboBox bank = dlg.Row("Bank account", Ui.Combo(200));
                foreach (DataRow r in App.Db.Query("SELECT l.id, l.name FROM ledgers l JOIN account_groups g ON g.id=l.group_id "
                    + "WHERE g.system_key='BANKG' AND l.active=1 ORDER BY l.name").Rows)
                {
                    Item i = new Item((long)r["id"], (string)r["name"], null);
                    bank.Items.Add(i);
                    // Preselects the cheque's deposit bank when it is among the active bank
                    // ledgers; otherwise the first ledger is picked below.
                    if (cheque.DepositBankId.HasValue && i.Id == cheque.DepositBankId.Value) bank.SelectedItem = i;
                }
                if (bank.SelectedItem == null && bank.Items.Count > 0) bank.SelectedIndex = 0;
                dlg.Note("A Contra voucher is made: the amount moves between the bank account and the cheque ledger.");
                dlg.SetOkText("Clear Cheque");
                dlg.OnSave = delegate
                {
                    // OnSave returns Ui.Try's result, so an exception from Clear gives false; with
                    // no bank ledger listed the id passed is 0.
                    return Ui.Try(delegate { ChequeService.Clear(id, date.Value, bank.SelectedItem == null ? 0 : ((Item)bank.SelectedItem).Id); });
                };
                // The grid and notifications refresh only when the dialog closes with OK.
                if (dlg.ShowDialog(this) == DialogResult.OK)
                {
                    RefreshData();
                    var main = MainForm.Instance;
                    if (main != null) main.RefreshNotifications();
                }
            }
        }

        void DoBounce()
        {
            long id = Sel();
            if (id == 0) return;
            using (var dlg = new FormDialog("Cheque bounced / cancelled", 500))
            {
                NepDateBox date = dlg.Row("Date (BS)", new NepDateBox(true));
                TextBox why = dlg.Row("Reason", Ui.Txt(200));
                dlg.Note("A Journal voucher is made: the party balance comes back (the cheque is reversed).");
                dlg.SetOkText("Mark Bounced");
                dlg.OnSave = delegate { return Ui.Try(delegate { ChequeService.Bounce(id, date.Value, why.Text); }); };
                if (dlg.ShowDialog(this) == DialogResult.OK)
                {
                    RefreshData();
                    var main = MainForm.Instance;
                    if (main != null) main.RefreshNotifications();
                }
            }
        }

        void DoUndo()
        {
            long id = Sel();
            if (id == 0) return;
            // Asks first because undo deletes the cheque's voucher; nothing refreshes if the user
            // declines or Undo throws.
            if (!Ui.Confirm("Undo the clearance / bounce of this cheque?\nIts voucher is deleted and the cheque becomes pending again.")) return;
            if (Ui.Try(delegate { ChequeService.Undo(id); }))
            {
                RefreshData();
                var main = MainForm.Instance;
                if (main != null) main.RefreshNotifications();
            }
        }
    }
}

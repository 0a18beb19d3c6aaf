/*
 * Collects a cheque's number, bank name, date and optional deposit bank in a modal dialog and
 * returns them as a ChequeDetail, or null when cancelled; it also formats a ChequeDetail as a
 * one-line summary. Ask prefills from an existing detail or from the entry date and lists active
 * ledgers of the bank group. It refuses a blank number or a cheque whose validity ends before the
 * entry date.
 */
using System;
using System.Data;
using System.Windows.Forms;
using Zenretra.Core;

namespace Zenretra.UI
{
    // ==================== CHEQUE DETAIL HELPERS ====================
    public static class ChequeUi
    {
        /// <summary>Ask for cheque details. Returns null if cancelled.</summary>
        public static ChequeDetail Ask(IWin32Window owner, ChequeDetail current, bool received, DateTime entryDate)
        {
            // Set only inside OnSave after validation passes, so it stays null on cancel.
            ChequeDetail result = null;
            using (var d = new FormDialog(received ? "Cheque Received" : "Cheque Issued", 520))
            {
                TextBox no = d.Row("Cheque number *", Ui.Txt(200));
                TextBox bank = d.Row(received ? "Drawn on (bank name)" : "Bank name", Ui.Txt(200));
                NepDateBox dt = d.Row("Cheque date (BS)", new NepDateBox(true));
                ComboBox bk = d.Row(received ? "Deposit to (our bank)" : "Our bank account", Ui.Combo(200, false));
                // The id-0 placeholder leaves the bank unchosen and becomes a null DepositBankId.
                bk.Items.Add(new Item(0, "(choose when cleared)", null));
                foreach (DataRow r in App.Db.Query("SELECT l.id, l.name FROM ledgers l JOIN account_groups g ON g.id=l.group_id WHERE g.system_key='BANKG' AND l.active=1 ORDER BY l.name").Rows) bk.Items.Add(new Item((long)r["id"], (string)r["name"], null));
                bk.SelectedIndex = 0;
                d.Note("Until the bank clears it, the amount stays in '" + (received ? "Cheques in Hand" : "Cheques Issued") + "'. Clear or bounce it on the Cheques page.\nA cheque is valid for " + ChequeService.ValidMonths + " months from its date. Post-dated cheques appear in the calendar and notifications.");
                dt.Value = current != null ? current.Date : entryDate;
                if (current != null)
                {
                    no.Text = current.No; bank.Text = current.BankName;
                    // Picks the stored bank only if it is still listed; otherwise the placeholder
                    // stays selected.
                    if (current.DepositBankId.HasValue) foreach (Item it in bk.Items) if (it.Id == current.DepositBankId.Value) bk.SelectedItem = it;
                }
                d.SetOkText("OK");
                d.OnSave = () =>
                {
                    if (no.Text.Trim() == "") { Ui.Warn("Please enter the cheque number."); return false; }
                    // Validity is judged against the entry date, not today: the cheque is rejected
                    // when ChequeService.ValidUntil of its date is earlier than entryDate.
                    if (ChequeService.ValidUntil(dt.Value) < entryDate)
                    { Ui.Warn("This cheque is older than " + ChequeService.ValidMonths + " months and is no longer valid."); return false; }
                    long bid = ((Item)bk.SelectedItem).Id;
                    result = new ChequeDetail { No = no.Text.Trim(), BankName = bank.Text.Trim(), Date = dt.Value, DepositBankId = bid > 0 ? (long?)bid : null };
                    return true;
                };
                // result is returned only on OK; any other dialog result gives null.
                return d.ShowDialog(owner) == DialogResult.OK ? result : null;
            }
        }

        public static string Summary(ChequeDetail c)
        {
            // Null gives an empty string, and the bank part is left out when BankName is empty.
            return c == null ? "" : "Chq " + c.No + (c.BankName != "" ? " (" + c.BankName + ")" : "") + " dt " + NepaliDate.ToBS(c.Date);
        }
    }
}

/*
 * The prompts around changing a saved bill or credit/debit note: the banner text of a cancelled
 * one, the reason asked before a printed one is saved again, and cancelling one from its list.
 * The rules themselves (permissions, fiscal year, returns, cheques, stock) stay in
 * InvoiceService.Save and InvoiceService.Cancel; this class only asks and reports.
 */
using System.Windows.Forms;
using Zenretra.Core;

namespace Zenretra.UI
{
    public static class InvoiceEdit
    {
        /// <summary>
        /// Banner of a cancelled document: when, by whom and why.
        /// </summary>
        public static string CancelledText(Invoice inv)
        {
            string at = inv.CancelledAt ?? string.Empty;
            return "CANCELLED" + (at.Length >= 10 ? " on " + NepaliDate.ToBS(at.Substring(0, 10)) + " BS" : string.Empty)
                + (string.IsNullOrEmpty(inv.CancelledBy) ? string.Empty : " by " + inv.CancelledBy)
                + ".  Reason: " + inv.CancelReason;
        }

        /// <summary>
        /// False stops the save. A new or never printed document passes without a question; a
        /// printed one needs a reason, which goes into the audit trail with the change. The print
        /// count is read from the database, because the open copy may have been printed since it
        /// was loaded.
        /// </summary>
        public static bool AskEditReason(Invoice inv)
        {
            if (inv.Id == 0) return true;
            long printed = App.Db.ScalarLong("SELECT print_count FROM invoices WHERE id=?", inv.Id);
            if (printed == 0) return true;
            string reason = Ui.AskText("Reason for change",
                "This " + Name(inv) + " has already been printed" + (printed > 1 ? " " + printed + " times" : string.Empty)
                + ". Please write why it is being changed; the reason is kept in the audit trail.", "Reason", "Save");
            if (reason == null) return false;
            inv.EditReason = reason;
            return true;
        }

        /// <summary>
        /// Asks for confirmation and a reason, then cancels the document. True when it was
        /// cancelled, so the list refreshes.
        /// </summary>
        public static bool Cancel(IWin32Window owner, long id)
        {
            Invoice inv = InvoiceService.Load(id);
            if (inv == null) { Ui.Info("This bill no longer exists."); return false; }
            string name = Name(inv);
            if (inv.Cancelled) { Ui.Info("This " + name + " is already cancelled."); return false; }
            if (!Ui.Confirm("Cancel " + name + " " + inv.No + " (Rs " + Ui.N(inv.Total) + ")?\n\n"
                + "It stays in the books marked CANCELLED; its stock and accounts are reversed.\nThis cannot be undone.")) return false;
            string reason = Ui.AskText("Cancel " + name, "Why is " + name + " " + inv.No + " being cancelled? The reason is kept in the audit trail.", "Reason", "Cancel " + (inv.IsReturn ? "Note" : "Bill"));
            if (reason == null) return false;
            return Ui.Try(() => InvoiceService.Cancel(id, reason));
        }

        /// <summary>
        /// "sales bill", "purchase bill", "credit note" or "debit note".
        /// </summary>
        static string Name(Invoice inv)
        {
            switch (inv.Type)
            {
                case "SR": return "credit note";
                case "PR": return "debit note";
                default: return inv.TypeName.ToLower() + " bill";
            }
        }
    }
}

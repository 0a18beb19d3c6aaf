/*
 * Keeps the cheques table in step with the bills and vouchers that carry a cheque, and posts the
 * vouchers that settle those cheques. Entry code calls SyncInvoice or SyncVoucher after the
 * entry's own voucher is saved, because the cheque amount is read back from that voucher's lines
 * on the Cheques in Hand or Cheques Issued ledger. OnDelete and Detail cover deleting an entry and
 * reloading its cheque fields. Clear and Bounce post a CV or JV voucher, link it to the cheque
 * through vouchers.cheque_id and clear_voucher_id, and move the status off Pending; Undo reverses
 * that. Every path that changes an entry goes through EnsureEditable, so only Pending cheques are
 * rewritten or deleted.
 */
using System;
using System.Data;
using System.Collections.Generic;

namespace Zenretra.Core
{
    /// <summary>
    /// Cheque register.
    ///
    /// A cheque is not cash, so it is booked on its own ledger and never mixed into
    /// cash or bank:
    ///   Cheque RECEIVED from a customer -> DEBIT  Cheques in Hand
    ///                                      CREDIT the customer (or Sales on a bill)
    ///   Cheque ISSUED to a supplier     -> DEBIT  the supplier
    ///                                      CREDIT Cheques Issued
    ///
    /// CLEARING moves the amount from the cheque ledger to the bank.
    /// BOUNCING moves it from the cheque ledger back to the party.
    /// Both post a voucher and are done from the Cheques page.
    ///
    /// A cheque is valid for ValidMonths months from its date.
    /// </summary>
    public static class ChequeService
    {
        /// <summary>A cheque is valid for this many months from its date.</summary>
        public const int ValidMonths = 6;

        /// <summary>Cheques in Hand</summary>
        public static long HandLedger { get { return Accounting.LedgerByKey(App.Db, "CHQ_HAND"); } }
        /// <summary>Cheques Issued</summary>
        public static long IssuedLedger { get { return Accounting.LedgerByKey(App.Db, "CHQ_ISSUED"); } }

        /// <summary>The last day on which a cheque with this date can be presented.</summary>
        public static DateTime ValidUntil(DateTime chequeDate) { return chequeDate.AddMonths(ValidMonths).AddDays(-1); }

        /// <summary>
        /// Checks the cheque number and that the cheque is still valid on the entry date.
        /// </summary>
        static void CheckDetail(ChequeDetail c, DateTime entryDate)
        {
            if (c == null || string.IsNullOrWhiteSpace(c.No))
                throw new BizException("Please enter the cheque number.");
            // Surrounding spaces do not count towards the 30-character limit, which matches the
            // trimmed number that Upsert stores.
            if (c.No.Trim().Length > 30)
                throw new BizException("Cheque number is too long.");
            // The entry date may not be later than the last valid day. For example, a cheque dated
            // 1 January is valid until 30 June, so an entry dated 1 July is refused. A cheque
            // dated after the entry (post-dated) always passes this check.
            if (ValidUntil(c.Date) < entryDate)
                throw new BizException("This cheque is dated " + NepaliDate.ToBS(c.Date) + " BS - it is older than "
                    + ValidMonths + " months and is no longer valid.");
        }

        /// <summary>
        /// Returns the cheque's status text, or null when the id is null or DBNull or Scalar finds
        /// no value, so an entry without a cheque reads as null.
        /// </summary>
        public static string StatusOf(object chequeId)
        {
            if (chequeId == null || chequeId is DBNull) return null;
            object s = App.Db.Scalar("SELECT status FROM cheques WHERE id=?", chequeId);
            return s == null ? null : (string)s;
        }

        /// <summary>
        /// A cheque that is no longer Pending cannot be changed or removed through its
        /// entry. Undo it on the Cheques page first.
        /// </summary>
        public static void EnsureEditable(object chequeId)
        {
            string s = StatusOf(chequeId);
            // Null (no cheque) and Pending pass. Any other status, such as Cleared or Bounced,
            // stops the change to the entry.
            if (s != null && s != "Pending")
                throw new BizException("The cheque of this entry is already " + s.ToUpperInvariant()
                    + ".\nUndo it on the Cheques page first if this entry must be changed.");
        }

        // ------------------------------------------------------ called by the entry bridges

        /// <summary>
        /// Creates / refreshes / removes the cheque row for a BILL, following the bill's
        /// settlement mode. The cheque amount is the movement of the bill's voucher on
        /// the cheque ledger.
        /// <paramref name="c"/> is null when the bill is not settled by Cheque.
        /// </summary>
        public static void SyncInvoice(long invoiceId, string mode, ChequeDetail c)
        {
            // Rows[0] is read directly, so the invoice must exist. cheque_id is DBNull when no
            // cheque is linked yet.
            DataRow inv = App.Db.Query(
                "SELECT inv_type, inv_date, party_id, cheque_id FROM invoices WHERE id=?", invoiceId).Rows[0];
            object chequeId = inv["cheque_id"];

            // The bill is no longer settled by cheque. Any linked cheque must still be Pending.
            // The invoice is unlinked before the cheque row is deleted, so the invoice never
            // points at a removed row.
            if (mode != "Cheque")
            {
                if (!(chequeId is DBNull)) { EnsureEditable(chequeId); App.Db.Exec("UPDATE invoices SET cheque_id=NULL WHERE id=?", invoiceId);
                    App.Db.Exec("DELETE FROM cheques WHERE id=?", chequeId); }
                return;
            }

            // Sales (inv_type S) book a received cheque on Cheques in Hand. Every other type is
            // treated as an issued cheque on Cheques Issued.
            bool sale = (string)inv["inv_type"] == "S";

            // The cheque amount is the voucher's movement on the cheque ledger; an existing
            // cheque row is updated instead of adding a second one.
            long chequeLedger = sale ? HandLedger : IssuedLedger;
            object voucherId = App.Db.Scalar("SELECT id FROM vouchers WHERE invoice_id=?", invoiceId);
            // With no voucher for the bill, the amount stays 0 and Upsert refuses it, so this must
            // run after the bill's voucher is posted. dr+cr adds both sides of every line on the
            // cheque ledger; for example, a sale voucher that debits Cheques in Hand 12,500 gives
            // 12,500.
            double chequeAmount = voucherId == null ? 0
                : App.Db.ScalarDouble("SELECT COALESCE(SUM(dr+cr),0) FROM voucher_lines WHERE voucher_id=? AND ledger_id=?", voucherId, chequeLedger);

            // The party is the bill party's ledger, and the bill date is the entry date used for
            // the validity check. The amount is rounded by App.R2 before it is stored.
            long newId = Upsert(chequeId,
                sale ? "R" : "I",
                Accounting.PartyLedger(App.Db, (long)inv["party_id"]),
                App.ParseDate(inv["inv_date"]), App.R2(chequeAmount), c);
            // The link is written back every time, so a newly inserted cheque gets linked. For an
            // updated row the id does not change.
            App.Db.Exec("UPDATE invoices SET cheque_id=? WHERE id=?", newId, invoiceId);
        }

        /// <summary>
        /// Same, for a voucher (receipt / payment). The cheque amount is the voucher's
        /// debit on "Cheques in Hand" (received) or credit on "Cheques Issued" (issued).
        /// </summary>
        public static void SyncVoucher(long voucherId, ChequeDetail c)
        {
            DataRow v = App.Db.Query(
                "SELECT v_date, cheque_id FROM vouchers WHERE id=?", voucherId).Rows[0];
            object chequeId = v["cheque_id"];

            long hand = HandLedger, issued = IssuedLedger;
            // Only the debit on Cheques in Hand and the credit on Cheques Issued count, which is
            // the side a new cheque is booked on. Other movements on those ledgers are ignored
            // here.
            double inHand   = App.Db.ScalarDouble("SELECT COALESCE(SUM(dr),0) FROM voucher_lines WHERE voucher_id=? AND ledger_id=?", voucherId, hand);
            double onIssued = App.Db.ScalarDouble("SELECT COALESCE(SUM(cr),0) FROM voucher_lines WHERE voucher_id=? AND ledger_id=?", voucherId, issued);

            // When both sums are zero or less, a linked cheque must still be Pending before it is
            // unlinked and deleted. A Cleared or Bounced one stops the edit.
            if (inHand <= 0 && onIssued <= 0)
            {
                // Cheque switched to Cash/Bank - drop the cheque row.
                if (!(chequeId is DBNull)) { EnsureEditable(chequeId); App.Db.Exec("UPDATE vouchers SET cheque_id=NULL WHERE id=?", voucherId);
                    App.Db.Exec("DELETE FROM cheques WHERE id=?", chequeId); }
                return;
            }
            if (inHand > 0 && onIssued > 0)
                throw new BizException("A voucher can hold one cheque only (received OR issued).");

            // For example, a receipt that debits Cheques in Hand 10,000 against credits of 7,000
            // to one customer and 3,000 to another records the 7,000 customer as the cheque's
            // party.
            bool received = inHand > 0;
            // The party is the largest line on the other side of the cheque ledger.
            object party = App.Db.Scalar(received
                ? "SELECT ledger_id FROM voucher_lines WHERE voucher_id=? AND cr>0 ORDER BY cr DESC LIMIT 1"
                : "SELECT ledger_id FROM voucher_lines WHERE voucher_id=? AND dr>0 ORDER BY dr DESC LIMIT 1", voucherId);
            // A voucher with a cheque line but no line on the opposite side has no party, so it is
            // refused.
            if (party == null) throw new BizException("The cheque voucher needs a party line.");

            // The voucher date is the entry date used for the validity check, and only the side
            // that was found is stored as the amount.
            long newId = Upsert(chequeId, received ? "R" : "I", (long)party,
                App.ParseDate(v["v_date"]), App.R2(received ? inHand : onIssued), c);
            App.Db.Exec("UPDATE vouchers SET cheque_id=? WHERE id=?", newId, voucherId);
        }

        /// <summary>
        /// Shared by both Sync methods. It validates the detail and the amount, then updates the
        /// existing cheque row or inserts a new one, and returns the id the caller writes into the
        /// entry's cheque_id.
        /// </summary>
        static long Upsert(object existing, string direction, long partyLedger, DateTime entryDate, double amount, ChequeDetail c)
        {
            CheckDetail(c, entryDate);
            // Zero or negative amounts are refused. This covers an entry whose voucher has nothing
            // on the cheque ledger.
            if (amount <= 0) throw new BizException("Cheque amount must be greater than zero.");

            // existing comes from a DataRow, so DBNull and null both mean the entry has no cheque
            // yet.
            if (!(existing is DBNull) && existing != null)
            {
                // A cleared or bounced cheque must not be rewritten.
                EnsureEditable(existing);
                // status, status_date and clear_voucher_id are left untouched, so re-saving an
                // entry never changes a cheque's settlement. A null bank name is stored as empty
                // text.
                App.Db.Exec(@"UPDATE cheques SET direction=?, party_ledger_id=?, bank_ledger_id=?, cheque_no=?, bank_name=?, cheque_date=?, amount=? WHERE id=?",
                    direction, partyLedger, c.DepositBankId, c.No.Trim(), (c.BankName ?? string.Empty).Trim(),
                    App.D(c.Date), amount, existing);
                return Convert.ToInt64(existing);
            }
            return App.Db.Insert(@"INSERT INTO cheques(direction,party_ledger_id,bank_ledger_id,cheque_no,bank_name,cheque_date,amount) VALUES(?,?,?,?,?,?,?)",
                direction, partyLedger, c.DepositBankId, c.No.Trim(), (c.BankName ?? string.Empty).Trim(), App.D(c.Date), amount);
        }

        /// <summary>
        /// Removes the cheque that an entry owns, when the entry is deleted.
        /// Refused if the cheque is no longer Pending.
        /// </summary>
        public static void OnDelete(object chequeId)
        {
            // An entry without a cheque does nothing here. A Cleared or Bounced cheque blocks the
            // delete through EnsureEditable.
            if (chequeId == null || chequeId is DBNull) return;
            EnsureEditable(chequeId);
            App.Db.Exec("DELETE FROM cheques WHERE id=?", chequeId);
        }

        /// <summary>The stored cheque for an entry, for reloading the cheque fields on edit.</summary>
        public static ChequeDetail Detail(object chequeId)
        {
            // Returns null both for an entry with no cheque and for a cheque_id whose row has
            // gone, so callers can treat both cases the same way.
            if (chequeId == null || chequeId is DBNull) return null;
            DataTable t = App.Db.Query("SELECT * FROM cheques WHERE id=?", chequeId);
            if (t.Rows.Count == 0) return null;
            DataRow r = t.Rows[0];
            // DepositBankId is null when bank_ledger_id is DBNull. Clear overwrites that column
            // with the bank actually used, so a cleared cheque reloads with that bank.
            return new ChequeDetail
            {
                No = (string)r["cheque_no"], BankName = (string)r["bank_name"],
                Date = App.ParseDate(r["cheque_date"]),
                DepositBankId = r["bank_ledger_id"] is DBNull ? (long?)null : (long)r["bank_ledger_id"],
            };
        }

        public static DataTable List(string status)
        {
            // The two blank columns are placeholders, filled in the loop below with BS dates
            // worked out from the AD cheque date. The Entry column prefers the bill; otherwise it
            // takes the voucher that owns the cheque. It skips clear_voucher_id because Clear and
            // Bounce also set that voucher's cheque_id.
            string sql = @"SELECT c.id, c.cheque_date AS AD, '' AS [Cheque Date (BS)], CASE c.direction WHEN 'R' THEN 'Received' ELSE 'Issued' END AS Type,
                    l.name AS Party, c.cheque_no AS [Cheque No], c.bank_name AS [Bank], c.amount AS Amount, c.status AS Status,
                    '' AS [Valid Until (BS)], COALESCE(c.status_date,'') AS [Status Date],
                    COALESCE((SELECT 'Bill ' || inv_no FROM invoices WHERE cheque_id=c.id), (SELECT v_type || ' ' || v_no FROM vouchers WHERE cheque_id=c.id AND id<>COALESCE(c.clear_voucher_id,0)), '') AS [Entry]
                FROM cheques c JOIN ledgers l ON l.id=c.party_ledger_id WHERE 1=1";
            List<object> p = new List<object>();
            // Null, empty or All lists every status. Any other value filters on the exact status
            // text.
            if (!string.IsNullOrEmpty(status) && status != "All") { sql += " AND c.status=?"; p.Add(status); }
            sql += " ORDER BY c.cheque_date, c.id";
            DataTable t = App.Db.Query(sql, p.ToArray());
            foreach (DataRow r in t.Rows)
            {
                // Each row's AD date feeds both BS columns. Status Date is converted only when it
                // is set, since COALESCE turned a null into empty text.
                DateTime ad = App.ParseDate(r["AD"]);
                r["Cheque Date (BS)"] = NepaliDate.ToBS(ad);
                r["Valid Until (BS)"] = NepaliDate.ToBS(ValidUntil(ad));
                if ((string)r["Status Date"] != string.Empty) r["Status Date"] = NepaliDate.ToBS(r["Status Date"]);
            }
            // AD only fed the conversion above, so it is dropped before the table is shown.
            t.Columns.Remove("AD");
            return t;
        }

        /// <summary>
        /// Loads the full cheque row, or throws when the id is unknown. Clear, Bounce and Undo use
        /// it.
        /// </summary>
        static DataRow Get(long id)
        {
            DataTable t = App.Db.Query("SELECT * FROM cheques WHERE id=?", id);
            if (t.Rows.Count == 0) throw new BizException("Cheque not found.");
            return t.Rows[0];
        }

        /// <summary>
        /// Returns the fiscal year id for a posting date. A date outside every fiscal year stops
        /// the clearing or bounce before any voucher is built.
        /// </summary>
        static long FyFor(DateTime d)
        {
            var fy = FiscalYearService.ForDate(d);
            if (fy == null) throw new BizException("No fiscal year covers " + NepaliDate.ToBS(d) + " BS.");
            return fy.Id;
        }

        // ------------------------------------------------------------ clear

        /// <summary>
        /// Honours a pending cheque into a bank account. The voucher moves the
        /// balance off the cheque ledger and onto the bank.
        /// </summary>
        public static long Clear(long id, DateTime date, long bankLedgerId)
        {
            // Licence and permission are checked before anything is read or written.
            License.EnsureWritable();
            Perm.Require("vouchers", "clear cheques");
            DataRow c = Get(id);
            // Only a Pending cheque can be cleared, so a cheque is never cleared twice.
            if ((string)c["status"] != "Pending")
                throw new BizException("This cheque is already " + c["status"] + ".");
            DateTime chequeDate = App.ParseDate(c["cheque_date"]);
            // The clearing date must fall between the cheque date and ValidUntil, both included.
            // For example, a cheque dated 1 January can be cleared from 1 January through 30 June.
            if (date < chequeDate)
                throw new BizException("A cheque cannot be cleared before its date (" + NepaliDate.ToBS(chequeDate) + " BS).");
            if (date > ValidUntil(chequeDate))
                throw new BizException("The cheque expired on " + NepaliDate.ToBS(ValidUntil(chequeDate))
                    + " BS (valid " + ValidMonths + " months). Mark it as bounced / cancelled instead.");
            // 0 means no bank account was selected.
            if (bankLedgerId == 0) throw new BizException("Select the bank account.");

            bool received = (string)c["direction"] == "R";
            double amt = Convert.ToDouble(c["amount"]);
            long result = 0;

            // The voucher save, the voucher link and the status change all run inside one
            // InTransaction call.
            App.Db.InTransaction(delegate()
            {
                Voucher v = new Voucher
                {
                    FyId = FyFor(date), Type = "CV", Date = date,
                    Narration = "Cheque " + c["cheque_no"] + (received ? " received" : " issued") + " - cleared by bank"
                };
                // Received: debit the bank and credit Cheques in Hand. Issued: debit Cheques
                // Issued and credit the bank. Both lines use the stored amount, so the voucher
                // balances.
                if (received)
                {
                    v.Lines.Add(new VoucherLine { LedgerId = bankLedgerId, Dr = amt });
                    v.Lines.Add(new VoucherLine { LedgerId = HandLedger,   Cr = amt });
                }
                else
                {
                    v.Lines.Add(new VoucherLine { LedgerId = IssuedLedger, Dr = amt });
                    v.Lines.Add(new VoucherLine { LedgerId = bankLedgerId, Cr = amt });
                }
                result = VoucherService.Save(v);
                // Link the clearing voucher to the cheque it settles.
                App.Db.Exec("UPDATE vouchers SET cheque_id=? WHERE id=?", id, result);
                // clear_voucher_id records the voucher that Undo will delete. bank_ledger_id is
                // replaced with the bank chosen here.
                App.Db.Exec("UPDATE cheques SET status='Cleared', status_date=?, clear_voucher_id=?, bank_ledger_id=? WHERE id=?",
                    App.D(date), result, bankLedgerId, id);
            });
            return result;
        }

        // ------------------------------------------------------------ bounce

        /// <summary>
        /// Marks a pending cheque as bounced or cancelled. The journal moves the amount
        /// off the cheque ledger and back onto the party.
        /// </summary>
        public static long Bounce(long id, DateTime date, string reason)
        {
            License.EnsureWritable();
            Perm.Require("vouchers", "mark cheques bounced");
            DataRow c = Get(id);
            // There is no date-range check here, so an expired cheque can still be bounced or
            // cancelled, as the message in Clear suggests.
            if ((string)c["status"] != "Pending")
                throw new BizException("This cheque is already " + c["status"] + ".");
            bool received = (string)c["direction"] == "R";
            double amt = Convert.ToDouble(c["amount"]);
            long party = (long)c["party_ledger_id"];
            long result = 0;

            App.Db.InTransaction(delegate()
            {
                Voucher v = new Voucher
                {
                    FyId = FyFor(date), Type = "JV", Date = date,
                    Narration = "Cheque " + c["cheque_no"] + (received ? " received" : " issued")
                        + " - bounced / cancelled" + (string.IsNullOrWhiteSpace(reason) ? string.Empty : " (" + reason.Trim() + ")")
                };
                // Received: debit the party and credit Cheques in Hand, which puts the amount back
                // on the customer. Issued: debit Cheques Issued and credit the party. For example,
                // a bounced received cheque of 5,000 leaves the customer owing 5,000 again.
                if (received)
                {
                    v.Lines.Add(new VoucherLine { LedgerId = party, Dr = amt });
                    v.Lines.Add(new VoucherLine { LedgerId = HandLedger, Cr = amt });
                }
                else
                {
                    v.Lines.Add(new VoucherLine { LedgerId = IssuedLedger, Dr = amt });
                    v.Lines.Add(new VoucherLine { LedgerId = party, Cr = amt });
                }
                result = VoucherService.Save(v);
                // Same linking as in Clear. The bounce journal is also kept in clear_voucher_id,
                // so Undo finds and deletes it the same way.
                App.Db.Exec("UPDATE vouchers SET cheque_id=? WHERE id=?", id, result);
                // A null reason is stored as empty text in remarks.
                App.Db.Exec("UPDATE cheques SET status='Bounced', status_date=?, clear_voucher_id=?, remarks=? WHERE id=?",
                    App.D(date), result, reason ?? string.Empty, id);
            });
            return result;
        }

        /// <summary>Puts a settled cheque back to Pending and removes its journal.</summary>
        public static void Undo(long id)
        {
            License.EnsureWritable();
            Perm.Require("vouchers", "undo cheque entries");
            DataRow c = Get(id);
            // Undoing a Pending cheque does nothing.
            if ((string)c["status"] == "Pending") return;
            App.Db.InTransaction(delegate()
            {
                // c was read before this update, so it still holds the old clear_voucher_id that
                // is used below.
                App.Db.Exec("UPDATE cheques SET status='Pending', status_date=NULL, clear_voucher_id=NULL WHERE id=?", id);
                if (!(c["clear_voucher_id"] is DBNull))
                {
                    long v = (long)c["clear_voucher_id"];
                    // The voucher's link to the cheque is removed before the voucher is deleted.
                    App.Db.Exec("UPDATE vouchers SET cheque_id=NULL WHERE id=?", v);
                    VoucherService.Delete(v);
                }
            });
        }

        /// <summary>
        /// Lists the raw Pending cheques, with AD dates and the R/I direction code, oldest first.
        /// </summary>
        public static DataTable Pending()
        {
            return App.Db.Query(@"SELECT c.id, c.direction, c.cheque_no, c.cheque_date, c.amount, l.name AS party FROM cheques c JOIN ledgers l ON l.id=c.party_ledger_id
                WHERE c.status='Pending' ORDER BY c.cheque_date");
        }
    }
}

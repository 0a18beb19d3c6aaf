/*
 * Loads, validates, saves, deletes and lists vouchers kept in the vouchers and voucher_lines
 * tables. Load builds a Voucher with its lines and cheque details, and both Save and Delete call
 * it so their guards can check the stored row. Save runs permission, open-year and per-type ledger
 * checks before any write. It then writes the header, replaces all lines, syncs the cheque,
 * refreshes postings and writes the audit entry inside one App.Db.InTransaction callback. List
 * builds a filtered query and fills the second date column after the query returns.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace Zenretra.Core
{
    /// <summary>Generic accounting voucher (Journal / Receipt / Payment / Contra).</summary>
    public static class VoucherService
    {
        /// <summary>
        /// Returns null when no row has this id; otherwise the header fields, the cheque link and
        /// the lines, ordered by their row id.
        /// </summary>
        public static Voucher Load(long id)
        {
            DataTable t = App.Db.Query("SELECT * FROM vouchers WHERE id=?", id);
            if (t.Rows.Count == 0) return null;
            DataRow r = t.Rows[0];
            // NULL invoice_id and cancel_of become null on the nullable ids, and is_opening counts
            // as true only when it equals 1; Save and Delete use these three to refuse changes.
            Voucher v = new Voucher
            {
                Id = id, FyId = (long)r["fy_id"], Type = (string)r["v_type"], No = (string)r["v_no"],
                Date = App.ParseDate(r["v_date"]), Narration = r["narration"] as string,
                InvoiceId = r["invoice_id"] is DBNull ? (long?)null : (long)r["invoice_id"],
                IsOpening = Convert.ToInt64(r["is_opening"]) == 1,
                CancelOf = r["cancel_of"] is DBNull ? (long?)null : Convert.ToInt64(r["cancel_of"]),
                CreatedAt = Convert.ToString(r["created_at"])
            };
            if (!(r["cheque_id"] is DBNull))
            {
                // The voucher is either the deposit/issue (editable) or the clear/bounce
                // (which belongs to the cheque and must go through Cheques).
                v.IsChequeEntry = App.Db.ScalarLong(
                    "SELECT COUNT(*) FROM cheques WHERE id=? AND clear_voucher_id=?", r["cheque_id"], id) > 0;
                // Cheque details are loaded only for the deposit or issue voucher; a clearance
                // voucher keeps Cheque unset, and Save then skips SyncVoucher for it.
                if (!v.IsChequeEntry)
                    v.Cheque = Zenretra.Core.ChequeService.Detail(r["cheque_id"]);
            }
            // Inner join with ledgers, so a line whose ledger row is missing is not returned.
            DataTable lines = App.Db.Query(
                @"SELECT vl.*, l.name FROM voucher_lines vl JOIN ledgers l ON l.id=vl.ledger_id
                  WHERE vl.voucher_id=? ORDER BY vl.id", id);
            foreach (DataRow l in lines.Rows)
                v.Lines.Add(new VoucherLine
                {
                    LedgerId = (long)l["ledger_id"], LedgerName = (string)l["name"],
                    Dr = Convert.ToDouble(l["dr"]), Cr = Convert.ToDouble(l["cr"]),
                    Narration = l["narration"] as string
                });
            return v;
        }

        /// <summary>
        /// Writes the voucher and returns its id: an Id above zero means edit, otherwise a new row
        /// is inserted and v.Id and v.No are set on the passed object. Every broken rule throws
        /// BizException before the transaction starts, or before the first write inside it.
        /// </summary>
        public static long Save(Voucher v)
        {
            License.EnsureWritable();
            Perm.Require("vouchers", "enter vouchers");
            // These checks use the caller's flags; the edit branch repeats them against the stored
            // row, because the object in memory may not match the database.
            if (v.InvoiceId.HasValue) throw new BizException("This voucher was created from a bill. Edit the bill instead.");
            if (v.CancelOf.HasValue) throw new BizException("This voucher reverses a cancelled bill and cannot be changed.");
            if (v.IsOpening) throw new BizException("The opening voucher is created by Year-end Close. Run 'Year-end Close' on the previous year again to refresh it.");
            if (v.Type == "SV" || v.Type == "PU") throw new BizException("Sales and purchase vouchers are created from bills.");
            FiscalYearService.EnsureOpen(v.FyId, v.Date);

            // Blank grid rows (no ledger and both amounts zero) are dropped from the caller's list
            // in place before counting, so two real lines plus empty rows still pass.
            v.Lines.RemoveAll(l => l.LedgerId == 0 && l.Dr == 0 && l.Cr == 0);
            if (v.Lines.Count < 2) throw new BizException("A voucher needs at least two lines (one debit and one credit).");

            // Ledger lookup by id. Lines whose ledger is not in it are rejected below, so every
            // later info[...] lookup finds its key.
            Dictionary<long, LedgerInfo> info = new Dictionary<long, LedgerInfo>();
            foreach (LedgerInfo l in Accounting.Ledgers(true)) info[l.Id] = l;

            int n = 0;
            foreach (VoucherLine l in v.Lines)
            {
                n++;
                if (l.LedgerId == 0 || !info.ContainsKey(l.LedgerId))
                    throw new BizException("Line " + n + ": select a ledger.");
                // Amounts are rounded with App.R2 and written back before the checks, so the saved
                // values are the rounded ones. Each line must carry exactly one positive side: Dr
                // 100, Cr 0 passes, while Dr 0, Cr 0 or Dr 50, Cr 50 fails.
                l.Dr = App.R2(l.Dr); l.Cr = App.R2(l.Cr);
                if (l.Dr < 0 || l.Cr < 0) throw new BizException("Line " + n + ": amounts cannot be negative.");
                if ((l.Dr > 0) == (l.Cr > 0)) throw new BizException("Line " + n + " (" + info[l.LedgerId].Name + "): enter either a debit or a credit amount.");
            }
            // Totals may differ by up to 0.005 to absorb floating-point residue. For example, Dr
            // 100.00 against Cr 99.99 differs by 0.01 and is rejected with that difference shown.
            if (Math.Abs(v.TotalDr - v.TotalCr) > 0.005)
                throw new BizException("Debit (" + v.TotalDr.ToString("#,##0.00") + ") and credit (" + v.TotalCr.ToString("#,##0.00") + ") totals must be equal.\nDifference: " + Math.Abs(v.TotalDr - v.TotalCr).ToString("#,##0.00"));
            if (v.TotalDr <= 0) throw new BizException("Voucher amount must be greater than zero.");

            // Two ledger flags drive the type rules: IsCashBank for the Cash/Bank restriction, and
            // IsMoney for the side that must move money; the messages show that IsMoney also
            // covers cheque ledgers.
            bool hasCash = v.Lines.Any(l => info[l.LedgerId].IsCashBank);

            // Any type other than JV, RV, PV and CV gets no extra rule here; SV and PU were
            // already refused above.
            switch (v.Type)
            {
                case "JV":
                    if (hasCash)
                        throw new BizException("Journal vouchers cannot use Cash or Bank ledgers.\nUse a Receipt, Payment or Contra voucher instead.");
                    break;

                // Example: Dr Bank 500 / Cr Customer 500 passes, while Dr Bank 500 / Cr Cash 500
                // fails the second test and belongs in a Contra.
                case "RV": // Receipt = Dr Cash/Bank, Cr others
                    if (!v.Lines.Any(l => l.Dr > 0 && info[l.LedgerId].IsMoney))
                        throw new BizException("A Receipt voucher must debit a Cash, Bank or Cheques in Hand ledger.");
                    if (v.Lines.Any(l => l.Cr > 0 && info[l.LedgerId].IsCashBank))
                        throw new BizException("Cash/Bank cannot be credited in a Receipt voucher (use Contra).");
                    break;

                case "PV": // Payment = Cr Cash/Bank, Dr others
                    if (!v.Lines.Any(l => l.Cr > 0 && info[l.LedgerId].IsMoney))
                        throw new BizException("A Payment voucher must credit a Cash, Bank or Cheques Issued ledger.");
                    if (v.Lines.Any(l => l.Dr > 0 && info[l.LedgerId].IsCashBank))
                        throw new BizException("Cash/Bank cannot be debited in a Payment voucher (use Contra).");
                    break;

                case "CV": // Contra only between Cash, Bank and cheque ledgers
                    if (v.Lines.Any(l => !info[l.LedgerId].IsMoney))
                        throw new BizException("A Contra voucher can only use Cash, Bank and cheque ledgers.");
                    break;
            }

            // Taken before the transaction so the EDIT audit entry holds the old state; null marks
            // a new voucher and selects ADD below.
            string before = v.Id > 0 ? Audit.VoucherSnapshot(App.Db, v.Id) : null;

            App.Db.InTransaction(() =>
            {
                // Reloads the stored voucher and applies the guards to it before the UPDATE, so a
                // voucher that is an opening, a cheque clearance, comes from a bill, or sits in a
                // closed year is refused even if the caller's object claims otherwise.
                if (v.Id > 0)
                {
                    Voucher cur = Load(v.Id);
                    if (cur == null) throw new BizException("Voucher no longer exists.");
                    if (cur.IsOpening) throw new BizException("The opening voucher is created by Year-end Close. Run 'Year-end Close' on the previous year again to refresh it.");
                    if (cur.IsChequeEntry)
                        throw new BizException("This voucher records a cheque clearance / bounce. Use 'Undo' on the Cheques page instead.");
                    Zenretra.Core.ChequeService.EnsureEditable(App.Db.Scalar("SELECT cheque_id FROM vouchers WHERE id=?", v.Id));
                    if (cur.InvoiceId.HasValue) throw new BizException("This voucher was created from a bill.");
                    if (cur.CancelOf.HasValue) throw new BizException("This voucher reverses a cancelled bill and cannot be changed.");
                    Perm.CheckEdit("voucher", cur.CreatedAt, 0, "change");
                    FiscalYearService.EnsureOpen(cur.FyId, cur.Date); // can't touch a closed year's vouchers
                    // NextVoucherNo takes the year and type, so moving the voucher to another type
                    // or year draws a fresh number; otherwise the number passed in is kept.
                    if (cur.Type != v.Type || cur.FyId != v.FyId)
                        v.No = Accounting.NextVoucherNo(App.Db, v.FyId, v.Type);

                    App.Db.Exec("UPDATE vouchers SET fy_id=?, v_type=?, v_no=?, v_date=?, narration=? WHERE id=?",
                                v.FyId, v.Type, v.No, v.Date, v.Narration, v.Id);
                    // Lines are replaced wholesale: old rows are deleted and the current list is
                    // inserted below, so line ids change on every edit.
                    App.Db.Exec("DELETE FROM voucher_lines WHERE voucher_id=?", v.Id);
                }
                else
                {
                    // The number is drawn inside the transaction just before the insert;
                    // created_by is NULL when there is no session.
                    v.No = Accounting.NextVoucherNo(App.Db, v.FyId, v.Type);
                    v.Id = App.Db.Insert(@"INSERT INTO vouchers(fy_id,v_type,v_no,v_date,narration,created_by)
                                            VALUES(?,?,?,?,?,?)",
                        v.FyId, v.Type, v.No, v.Date, v.Narration, App.Session == null ? null : (object)App.Session.UserId);
                }
                foreach (VoucherLine l in v.Lines)
                    App.Db.Exec("INSERT INTO voucher_lines(voucher_id,ledger_id,dr,cr,narration) VALUES(?,?,?,?,?)",
                                v.Id, l.LedgerId, l.Dr, l.Cr, l.Narration);
                // Clearance vouchers are skipped, so their cheque link is handled only through
                // ChequeService's own paths.
                if (!v.IsChequeEntry)
                    Zenretra.Core.ChequeService.SyncVoucher(v.Id, v.Cheque);
                Accounting.AfterPosting(v.Date);

                // Audit runs inside the same callback as the writes, after AfterPosting.
                if (before == null) Audit.Voucher("ADD", v.Id, null, null);
                else Audit.Voucher("EDIT", v.Id, null, before);
            });
            return v.Id;
        }

        /// <summary>
        /// An unknown id returns silently. Opening vouchers skip the edit-window and open-year
        /// checks, but need an administrator when a session exists; with no session that check is
        /// skipped.
        /// </summary>
        public static void Delete(long id)
        {
            License.EnsureWritable();
            Voucher v = Load(id);
            if (v == null) return;
            Perm.Require("vouchers", "delete vouchers");
            if (v.InvoiceId.HasValue) throw new BizException("This voucher belongs to a bill. Cancel the bill instead.");
            if (v.CancelOf.HasValue) throw new BizException("This voucher reverses a cancelled bill and cannot be deleted.");
            if (!v.IsOpening) Perm.CheckEdit("voucher", v.CreatedAt, 0, "delete");
            if (v.IsChequeEntry)
                throw new BizException("This voucher records a cheque clearance / bounce. Use 'Undo' on the Cheques page instead.");
            if (v.IsOpening)
            {
                // The opening voucher is normally rebuilt by Year-end Close. Allow an admin
                // to remove it directly.
                if (App.Session != null && !App.Session.IsAdmin)
                    throw new BizException("Only an administrator can remove an opening voucher.");
            }
            else
                FiscalYearService.EnsureOpen(v.FyId, v.Date);

            App.Db.InTransaction(() =>
            {
                // Cheque cleanup and the audit snapshot run before the DELETE, while the voucher
                // row can still be read.
                Zenretra.Core.ChequeService.OnDelete(App.Db.Scalar("SELECT cheque_id FROM vouchers WHERE id=?", id));
                Audit.VoucherDeleted(id, v.Type, v.No, Audit.VoucherSnapshot(App.Db, id));
                App.Db.Exec("DELETE FROM vouchers WHERE id=?", id);
                // Opening vouchers skip AfterPosting.
                if (!v.IsOpening) Accounting.AfterPosting(v.Date);
            });
        }

        /// <summary>
        /// Each supplied filter appends an AND clause and its parameter in the same order, so the
        /// placeholders and the argument array stay aligned. WHERE 1=1 lets every filter start with
        /// AND, and an empty type or "ALL" means no type filter.
        /// </summary>
        public static DataTable List(long? fyId, DateTime? from, DateTime? to, string type, string search)
        {
            // Amount is the debit total of the lines. is_opening overrides the type label, and any
            // type not named in the CASE shows as Purchase.
            string sql = @"SELECT v.id, v.v_date AS AD, '' AS [Date (BS)], v.v_no AS [Voucher No],
                    CASE WHEN v.is_opening=1 THEN 'Opening' WHEN v.v_type='JV' THEN 'Journal' WHEN v.v_type='RV' THEN 'Receipt' WHEN v.v_type='PV' THEN 'Payment' WHEN v.v_type='CV' THEN 'Contra' WHEN v.v_type='SV' THEN 'Sales' WHEN v.v_type='SR' THEN 'Sales Return' WHEN v.v_type='PR' THEN 'Purchase Return' ELSE 'Purchase' END AS Type,
                    v.narration AS Narration, (SELECT SUM(dr) FROM voucher_lines WHERE voucher_id=v.id) AS Amount
                FROM vouchers v WHERE 1=1";
            List<object> a = new List<object>();
            if (fyId.HasValue) { sql += " AND v.fy_id=?"; a.Add(fyId.Value); }
            if (from.HasValue) { sql += " AND v.v_date>=?"; a.Add(from.Value); }
            if (to.HasValue) { sql += " AND v.v_date<=?"; a.Add(to.Value); }
            if (!string.IsNullOrEmpty(type) && type != "ALL") { sql += " AND v.v_type=?"; a.Add(type); }
            if (!string.IsNullOrWhiteSpace(search))
            {
                sql += " AND (v.v_no LIKE ? OR v.narration LIKE ?)";
                // The trimmed search is wrapped in % for a contains match and added twice, once
                // for each placeholder.
                a.Add("%" + search.Trim() + "%"); a.Add("%" + search.Trim() + "%");
            }
            // Newest date first, then highest id within the same date.
            sql += " ORDER BY v.v_date DESC, v.id DESC";
            DataTable dt = App.Db.Query(sql, a.ToArray());
            // Date (BS) is selected as an empty column and filled per row from AD by
            // NepaliDate.ToBS after the query.
            foreach (DataRow r in dt.Rows) r["Date (BS)"] = NepaliDate.ToBS(r["AD"]);
            return dt;
        }
    }
}

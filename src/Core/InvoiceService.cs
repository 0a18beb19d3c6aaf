/*
 * Keeps the business's sales and purchase bills and their returns in the invoices, invoice_items
 * and invoice_expenses tables. Save is the one way in for writes: it checks the licence,
 * permissions and edit rules, then either sends a return to SaveReturn or validates a bill,
 * applies the tax rules and spreads import expenses. Both paths end in SaveCore, which rewrites
 * the header and lines in one transaction, rechecks stock, copies the party details, posts to the
 * accounts and writes the audit entry. Cancel and Delete use the same stock check and posting
 * steps, and both refuse a bill that still has returns. Numbering, returnable-line lookups and the
 * register query are read-only helpers around this.
 */
using System;
using System.Collections.Generic;
using System.Data;

namespace Zenretra.Core
{
    /// <summary>
    /// Every member is static and reads and writes through App.Db, so all of them share the same
    /// database and settings.
    /// </summary>
    public static class InvoiceService
    {
        /// <summary>Next free sales invoice number in the given fiscal year.</summary>
        public static string NextSalesNo(long fyId)
        {
            // The prefix comes from the sales_prefix setting and falls back to "SI-" when that
            // setting is not set.
            string prefix = App.Setting("sales_prefix", "SI-");
            // The search starts at the count of sales bills in the fiscal year plus one. For
            // example, with 12 bills the first try is SI-0013. A count can fall behind the numbers
            // actually in use (a typed-in or removed number), so the loop below moves forward
            // until it finds a number nobody has.
            long n = App.Db.ScalarLong(
                "SELECT COUNT(*) FROM invoices WHERE inv_type='S' AND fy_id=?", fyId) + 1;
            while (true)
            {
                // The "0000" format pads to at least four digits: 7 becomes "0007", and 12345
                // stays "12345".
                string cand = prefix + n.ToString("0000");
                // A candidate counts as free only within the same fiscal year, so the same number
                // can exist again in another year.
                if (App.Db.ScalarLong(
                        "SELECT COUNT(*) FROM invoices WHERE inv_type='S' AND fy_id=? AND inv_no=?",
                        fyId, cand) == 0) return cand;
                n++;
            }
        }

        // ---------------------------------------------------------------
        // Load an existing bill into the model objects.
        // ---------------------------------------------------------------
        public static Invoice Load(long id)
        {
            // An unknown id gives null rather than an exception, so callers must check for it.
            DataTable d = App.Db.Query("SELECT * FROM invoices WHERE id=?", id);
            if (d.Rows.Count == 0) return null;

            // Columns read with a direct cast must come back as exactly that .NET type. Columns
            // read through Convert accept any compatible numeric or string value.
            DataRow h = d.Rows[0];
            // BillType is normalised so that anything other than "P" becomes "V". VatOverride is
            // filled only when vat_manual is 1. CancelledBy shows the user's full name, or the
            // username when there is no full name, and an empty string when the lookup gives null.
            var inv = new Invoice
            {
                Id = id,
                Type = (string)h["inv_type"],
                FyId = (long)h["fy_id"],
                No = (string)h["inv_no"],
                Date = App.ParseDate(h["inv_date"]),
                PartyId = (long)h["party_id"],
                Remarks = h["remarks"] == DBNull.Value ? "" : (string)h["remarks"],
                PaymentMode = (string)h["payment_mode"],
                BankLedgerId = h["bank_ledger_id"] is DBNull ? (long?)null : (long)h["bank_ledger_id"],
                IsImport = Convert.ToInt64(h["is_import"]) == 1,
                CustomsLedgerId = h["customs_ledger_id"] is DBNull ? (long?)null : (long)h["customs_ledger_id"],
                Cheque = ChequeService.Detail(h["cheque_id"]),
                RefInvoiceId = h["ref_invoice_id"] is DBNull ? (long?)null : Convert.ToInt64(h["ref_invoice_id"]),
                BillType = Convert.ToString(h["bill_type"]) == "P" ? "P" : "V",
                Margin = Convert.ToDouble(h["margin"]),
                SupplierTotal = h["supplier_total"] is DBNull ? (double?)null : Convert.ToDouble(h["supplier_total"]),
                VatInCost = Convert.ToInt64(h["vat_in_cost"]) == 1,
                Cancelled = Convert.ToInt64(h["cancelled"]) == 1,
                CancelReason = Convert.ToString(h["cancel_reason"]),
                CancelledAt = Convert.ToString(h["cancelled_at"]),
                CancelledBy = Convert.ToString(App.Db.Scalar(
                    "SELECT COALESCE(full_name, username) FROM users WHERE id=?",
                    h["cancelled_by"] is DBNull ? 0L : h["cancelled_by"]) ?? ""),
                CreatedAt = Convert.ToString(h["created_at"]),
                PrintCount = Convert.ToInt32(h["print_count"])
            };

            // Lines are read in item id order, which is the order SaveCore inserted them. The
            // product join supplies the "code - name" text and the unit. Because it is an inner
            // join, an item whose product row is missing does not appear.
            foreach (DataRow r in App.Db.Query(
                "SELECT it.*, p.code || ' - ' || p.name AS ptext, p.unit FROM invoice_items it " +
                "JOIN products p ON p.id=it.product_id WHERE it.invoice_id=? ORDER BY it.id", id).Rows)
            {
                // A missing batch becomes an empty string and a missing expiry becomes null.
                // RefItemId is set only on return lines, where it points at the original bill's
                // item.
                inv.Lines.Add(new InvoiceLine
                {
                    ProductId = (long)r["product_id"],
                    ProductText = (string)r["ptext"],
                    Unit = (string)r["unit"],
                    Qty = Convert.ToDouble(r["qty"]),
                    Rate = Convert.ToDouble(r["rate"]),
                    Discount = Convert.ToDouble(r["discount"]),
                    VatRate = Convert.ToDouble(r["vat_rate"]),
                    Batch = r["batch_no"] as string ?? "",
                    SP = Convert.ToDouble(r["sp"]),
                    Customs = Convert.ToDouble(r["customs"]),
                    AllocExp = Convert.ToDouble(r["alloc_exp"]),
                    VatOverride = Convert.ToInt64(r["vat_manual"]) == 1 ? (double?)Convert.ToDouble(r["vat_amount"]) : null,
                    Expiry = r["expiry_date"] is DBNull || r["expiry_date"] == null
                                  ? (DateTime?)null : App.ParseDate(r["expiry_date"]),
                    RefItemId = r["ref_item_id"] is DBNull ? (long?)null : Convert.ToInt64(r["ref_item_id"])
                });
            }

            // The ledgers table is joined twice: once (a) for the expense ledger's name and once
            // (b) for the ledger it was paid from.
            foreach (DataRow r in App.Db.Query(
                "SELECT e.*, a.name AS lname, b.name AS pname FROM invoice_expenses e " +
                "JOIN ledgers a ON a.id=e.ledger_id JOIN ledgers b ON b.id=e.paid_from_id " +
                "WHERE e.invoice_id=? ORDER BY e.id", id).Rows)
            {
                inv.Expenses.Add(new ExpenseLine
                {
                    LedgerId = (long)r["ledger_id"],
                    PaidFromId = (long)r["paid_from_id"],
                    LedgerName = (string)r["lname"],
                    PaidFromName = (string)r["pname"],
                    Amount = Convert.ToDouble(r["amount"])
                });
            }

            return inv;
        }

        /// <summary>
        /// Maps the type codes to display names. Any unknown code is returned unchanged.
        /// </summary>
        public static string TypeName(string t)
        {
            switch (t)
            {
                case "S": return "Sales";
                case "P": return "Purchase";
                case "SR": return "Sales Return";
                case "PR": return "Purchase Return";
                default: return t;
            }
        }

        // ---------------------------------------------------------------
        // Returns - credit note (SR) against a sales bill, debit note
        // (PR) against a purchase bill. Reads the original, reverses the
        // quantities back into stock and the proper (adjusting) ledgers.
        // ---------------------------------------------------------------
        public static string NextReturnNo(string type, long fyId)
        {
            // Any type other than "SR" uses the purchase-return setting and its "PR-" default.
            string prefix = App.Setting(type == "SR" ? "sr_prefix" : "pr_prefix", type == "SR" ? "SR-" : "PR-");
            // Uses the same count-then-probe numbering as NextSalesNo, counted separately for each
            // return type and fiscal year.
            long n = App.Db.ScalarLong(
                "SELECT COUNT(*) FROM invoices WHERE inv_type=? AND fy_id=?", type, fyId) + 1;
            while (true)
            {
                string cand = prefix + n.ToString("0000");
                if (App.Db.ScalarLong(
                        "SELECT COUNT(*) FROM invoices WHERE inv_type=? AND fy_id=? AND inv_no=?",
                        type, fyId, cand) == 0) return cand;
                n++;
            }
        }

        /// <summary>Changing or deleting a bill that already has returns against it would strand those
        /// return notes (their original would no longer exist, and a purchase's batches would vanish
        /// under them), so it is blocked until the returns are cancelled/deleted first.</summary>
        private static void EnsureNoReturns(long id, string action, bool activeOnly = false)
        {
            // With activeOnly, only returns that are not cancelled block the action; Cancel uses
            // this mode. Save and Delete pass false, so for them even a cancelled return blocks.
            DataTable dt = App.Db.Query(
                "SELECT inv_no FROM invoices WHERE ref_invoice_id=?" + (activeOnly ? " AND cancelled=0" : "") +
                " ORDER BY id", id);
            // A bill with no returns passes without any exception.
            if (dt.Rows.Count == 0) return;
            var nos = new List<string>();
            foreach (DataRow r in dt.Rows) nos.Add((string)r[0]);
            // The message names every return number and picks singular or plural. The wording
            // depends on whether only active returns were counted.
            throw new BizException("This bill has " + dt.Rows.Count + " return" + (dt.Rows.Count == 1 ? "" : "s") +
                " (" + string.Join(", ", nos.ToArray()) + ").\n" +
                (activeOnly ? "Cancel the return" : "Returns cannot be changed - use a new return, or cancel the bill only after cancelling the return") +
                (dt.Rows.Count == 1 ? "" : "s") + (activeOnly ? " first if you really need to " + action + " the bill." : "."));
        }

        /// <summary>The lines of an original bill together with how much of each line was already
        /// returned (by other, not-cancelled returns) and how much is still returnable.</summary>
        public static DataTable ReturnableLines(long originalId, long excludeReturnId)
        {
            // Returned adds up the quantities of other, not-cancelled return lines that point at
            // this item through ref_item_id. The return given as excludeReturnId is left out, so a
            // return being edited does not count its own earlier quantities against itself.
            // Example: 10 billed, another return of 3, and this return previously 2 gives Returned
            // 3 and Remaining 7. The parameters are bound in order: excludeReturnId twice, then
            // originalId.
            return App.Db.Query(
                "SELECT it.id AS item_id, it.product_id, p.code || ' - ' || p.name AS Product, p.unit AS Unit, it.batch_no AS Batch,\n" +
                "                    it.qty AS Qty,\n" +
                "                    COALESCE((SELECT SUM(r.qty) FROM invoice_items r JOIN invoices ri ON ri.id=r.invoice_id WHERE r.ref_item_id=it.id AND ri.id<>? AND ri.cancelled=0),0) AS Returned,\n" +
                "                    it.qty - COALESCE((SELECT SUM(r.qty) FROM invoice_items r JOIN invoices ri ON ri.id=r.invoice_id WHERE r.ref_item_id=it.id AND ri.id<>? AND ri.cancelled=0),0) AS Remaining,\n" +
                "                    it.rate AS Rate, it.discount AS Discount, it.vat_rate AS VatRate, it.expiry_date AS Expiry\n" +
                "                FROM invoice_items it JOIN products p ON p.id=it.product_id WHERE it.invoice_id=? ORDER BY it.id",
                excludeReturnId, excludeReturnId, originalId);
        }

        /// <summary>Bills a return note may be made against - bills that are not cancelled, not imports, of
        /// the opposite type, and still have something left to return.</summary>
        public static DataTable ReturnableBills(string returnType, string search)
        {
            // A sales return is made against a sales bill, and a purchase return against a
            // purchase bill.
            string type = returnType == "SR" ? "S" : "P";        // sales return -> sales bill, purchase return -> purchase bill
            // The search text is wrapped in % for a contains-match on the bill number or party
            // name. A null or blank search matches every bill.
            string s = "%" + (search ?? "").Trim() + "%";
            // The EXISTS test keeps only bills with at least one line still not fully returned.
            // The 1e-7 margin stops rounding leftovers from keeping a fully returned bill in the
            // list. Only the 300 newest bills by date are listed.
            return App.Db.Query(
                "SELECT i.id, i.inv_no AS [Bill No], i.inv_date AS AD, p.name AS Party, i.grand_total AS Amount, f.name AS FY\n" +
                "                FROM invoices i JOIN parties p ON p.id=i.party_id JOIN fiscal_years f ON f.id=i.fy_id\n" +
                "                WHERE i.inv_type=? AND p.party_kind<>'Cancelled' AND i.cancelled=0 AND i.is_import=0 AND (i.inv_no LIKE ? OR p.name LIKE ?)\n" +
                "                  AND EXISTS (SELECT 1 FROM invoice_items it WHERE it.invoice_id=i.id\n" +
                "                              AND it.qty > COALESCE((SELECT SUM(r.qty) FROM invoice_items r JOIN invoices ri ON ri.id=r.invoice_id WHERE r.ref_item_id=it.id AND ri.cancelled=0),0) + 0.0000001)\n" +
                "                ORDER BY i.inv_date DESC, i.id DESC LIMIT 300",
                type, s, s);
        }

        /// <summary>
        /// Validates a credit or debit note against its original bill. It then rebuilds every line
        /// from the original's data, so only the quantity the user entered is taken from the input,
        /// and saves through SaveCore.
        /// </summary>
        private static long SaveReturn(Invoice inv)
        {
            bool sales = inv.Type == "SR";
            // A return must always name its original bill.
            if (!inv.RefInvoiceId.HasValue)
                throw new BizException("Select the original " + (sales ? "sales bill" : "purchase bill") + " that is being returned.");

            // The party_kind join is what lets the check below refuse bills recorded under the
            // 'Cancelled' party.
            DataTable otb = App.Db.Query(
                "SELECT i.*, p.party_kind FROM invoices i JOIN parties p ON p.id=i.party_id WHERE i.id=?", inv.RefInvoiceId.Value);
            if (otb.Rows.Count == 0) throw new BizException("The original bill no longer exists.");
            DataRow o = otb.Rows[0];

            // The original must have the matching type, must not be cancelled or recorded under
            // the 'Cancelled' party, and must not be an import.
            if ((string)o["inv_type"] != (sales ? "S" : "P"))
                throw new BizException("A " + (sales ? "sales return must be against a sales bill."
                                                     : "purchase return must be against a purchase bill."));
            if ((string)o["party_kind"] == "Cancelled" || Convert.ToInt64(o["cancelled"]) == 1)
                throw new BizException("A cancelled bill cannot be returned.");
            if (Convert.ToInt64(o["is_import"]) == 1)
                throw new BizException("Returns of import bills are not handled here (customs duty is not refunded).\nPlease pass a journal voucher for it.");

            // A return can be dated on its original bill's date but not before it.
            DateTime origDate = App.ParseDate(o["inv_date"]);
            if (inv.Date < origDate)
                throw new BizException("The return date cannot be before the bill date (" + NepaliDate.ToBS(origDate) + " BS).");

            // The party, VAT-in-cost flag and bill type always come from the original. Import
            // data, expenses, the customs ledger and the cheque are cleared, so a return never
            // carries them.
            inv.PartyId = Convert.ToInt64(o["party_id"]);
            inv.IsImport = false;
            inv.Expenses.Clear();
            inv.CustomsLedgerId = null;
            inv.Cheque = null;
            inv.VatInCost = Convert.ToInt64(o["vat_in_cost"]) == 1;
            inv.BillType = Convert.ToString(o["bill_type"]) == "P" ? "P" : "V";

            // A blank number gets the next free return number for this type and fiscal year.
            if (string.IsNullOrWhiteSpace(inv.No)) inv.No = NextReturnNo(inv.Type, inv.FyId);
            if (string.IsNullOrWhiteSpace(inv.Remarks))
                throw new BizException("Please write the reason for the return (it is printed on the " + (sales ? "credit" : "debit") + " note).");
            // The note number must be unique for its type within the fiscal year. The return's own
            // id is excluded so that saving an edit does not clash with itself.
            if (App.Db.ScalarLong("SELECT COUNT(*) FROM invoices WHERE inv_type=? AND fy_id=? AND inv_no=? AND id<>?",
                    inv.Type, inv.FyId, inv.No.Trim(), inv.Id) > 0)
                throw new BizException((sales ? "Credit note " : "Debit note ") + inv.No + " already exists in this fiscal year.");

            // Any mode other than Cash or Bank becomes Credit. A CashSales party cannot have a
            // credit return, so it is switched to Cash. Only Bank keeps a bank ledger, and Bank
            // requires one.
            if (inv.PaymentMode != "Cash" && inv.PaymentMode != "Bank") inv.PaymentMode = "Credit";
            if ((string)o["party_kind"] == "CashSales" && inv.PaymentMode == "Credit") inv.PaymentMode = "Cash";
            if (inv.PaymentMode != "Bank") inv.BankLedgerId = null;
            else if (!inv.BankLedgerId.HasValue) throw new BizException("Select the bank account.");

            // Which lines were really sold on this bill, and how much of each is still returnable.
            var src = new Dictionary<long, DataRow>();
            // Maps each original item id to its row, with Returned and Remaining worked out
            // without counting this return itself.
            foreach (DataRow r in ReturnableLines(inv.RefInvoiceId.Value, inv.Id).Rows)
                src[Convert.ToInt64(r["item_id"])] = r;

            var keep = new List<InvoiceLine>();
            var done = new HashSet<long>();
            // Lines with zero quantity are dropped without an error, so the user can leave
            // unreturned rows at zero.
            foreach (InvoiceLine l in inv.Lines)
            {
                if (l.Qty == 0) continue;
                // Each line must point at an item of the original bill, and the `done` set rejects
                // the same original item appearing twice.
                if (!l.RefItemId.HasValue || !src.ContainsKey(l.RefItemId.Value))
                    throw new BizException("A returned line does not belong to the original bill.");
                if (!done.Add(l.RefItemId.Value)) throw new BizException("A bill line is entered twice.");
                DataRow s = src[l.RefItemId.Value];
                double origQty = Convert.ToDouble(s["Qty"]), rem = Convert.ToDouble(s["Remaining"]),
                       doneQty = Convert.ToDouble(s["Returned"]);
                if (l.Qty < 0)
                    throw new BizException("Return quantity cannot be negative (" + s["Product"] + ").");
                // The 1e-7 margin allows the full remainder to be returned despite floating-point
                // error.
                if (l.Qty > rem + 1e-7)
                    throw new BizException("Only " + rem.ToString("#,##0.###") + " " + s["Unit"] + " of " + s["Product"] +
                                           " can be returned.\n(Billed " + origQty.ToString("#,##0.###") + ", already returned " +
                                           doneQty.ToString("#,##0.###") + ".)");

                // The product, text, unit, batch, rate and VAT rate are overwritten from the
                // original. The return is therefore always valued at the original terms, whatever
                // was typed.
                double lineDisc = Convert.ToDouble(s["Discount"]);
                l.ProductId = Convert.ToInt64(s["product_id"]);
                l.ProductText = (string)s["Product"];
                l.Unit = (string)s["Unit"];
                l.Batch = s["Batch"] as string ?? "";
                l.Rate = Convert.ToDouble(s["Rate"]);
                l.VatRate = Convert.ToDouble(s["VatRate"]);
                // Discount of what is still out (equal to the bill discount when nothing was returned before).
                double rest = App.R2(lineDisc - App.R2(lineDisc * doneQty / origQty));
                l.Discount = Math.Abs(l.Qty - rem) < 1e-7 ? rest                    // the whole remainder -> all of it
                                                          : Math.Min(rest, App.R2(lineDisc * l.Qty / origQty));
                // Return lines carry no selling price, customs, allocated expense or manual VAT.
                l.SP = 0; l.Customs = 0; l.AllocExp = 0; l.VatOverride = null;
                // The expiry is copied from the original. A DBNull, null or empty value all mean
                // no expiry.
                l.Expiry = s["Expiry"] is DBNull || s["Expiry"] == null || Convert.ToString(s["Expiry"]) == ""
                           ? (DateTime?)null : App.ParseDate(s["Expiry"]);
                keep.Add(l);
            }
            // Only the lines that were kept and rebuilt are saved.
            inv.Lines = keep;
            if (inv.Lines.Count == 0) throw new BizException("Enter the quantity returned for at least one product.");

            // The fiscal year is checked for the return's own date. The total, which comes from
            // the Invoice model, must be positive after the lines are rebuilt.
            CheckFyOpen(inv.FyId, inv.Date);
            if (inv.Total <= 0) throw new BizException("Return amount must be greater than zero.");

            var products = new HashSet<long>();
            foreach (InvoiceLine l in inv.Lines) products.Add(l.ProductId);

            // If SaveCore fails after its insert has set a new id, the object's id is restored to
            // its earlier value before the exception is rethrown.
            long keepId = inv.Id;
            try { SaveCore(inv, products); }
            catch { inv.Id = keepId; throw; }
            return inv.Id;
        }

        /// <summary>
        /// Every fiscal-year check in this class goes through this one call.
        /// </summary>
        private static void CheckFyOpen(long fyId, DateTime date) { FiscalYearService.EnsureOpen(fyId, date); }

        /// <summary>Sets the bill type and VAT handling. Outside the VAT period a sales bill has no VAT
        /// and a VAT purchase bill keeps its VAT in the cost.</summary>
        private static void ApplyTaxRules(Invoice inv)
        {
            // Whether the bill date falls in the VAT period is decided by App.IsVat.
            bool inVatPeriod = App.IsVat(inv.Date);
            // VatInCost is reset on every save. It is set again only for a VAT purchase dated
            // outside the VAT period.
            inv.VatInCost = false;

            // A sales bill is always type "V" with no margin or supplier total. Outside the VAT
            // period all its VAT rates are set to zero.
            if (inv.Type == "S")
            {
                inv.BillType = "V";
                inv.Margin = 0;
                inv.SupplierTotal = null;
                if (!inVatPeriod)
                    foreach (InvoiceLine l in inv.Lines) l.VatRate = 0;
                return;
            }
            // Only "S" and "P" reach this point, because Save sends returns to SaveReturn before
            // calling this.
            if (inv.Type != "P") return;

            // purchase: V = VAT bill, P = purchase bill (no VAT)
            inv.BillType = inv.BillType == "P" ? "P" : "V";
            // The margin must be from 0 to 1000 inclusive; anything outside throws.
            if (inv.Margin < 0 || inv.Margin > 1000) throw new BizException("Margin % must be between 0 and 1000.");
            // A negative supplier total is discarded rather than rejected.
            if (inv.SupplierTotal.HasValue && inv.SupplierTotal.Value < 0) inv.SupplierTotal = null;
            if (inv.BillType == "P")
            {
                // A purchase bill of type "P" has no VAT, so both the rate and any manual VAT
                // amount are cleared.
                foreach (InvoiceLine l in inv.Lines) { l.VatRate = 0; l.VatOverride = null; }
            }
            else if (!inVatPeriod) inv.VatInCost = true;                  // VAT is part of the cost
        }

        /// <summary>Selling price from a unit cost and a margin %, rounded up to a whole amount.</summary>
        public static double SellPrice(double costPerUnit, double marginPct)
        {
            // A zero or negative cost gives a price of 0.
            if (costPerUnit <= 0) return 0;
            // Rounding to 4 places before Ceiling stops floating-point noise from pushing the
            // price up a whole unit. Example: cost 100 and margin 12 gives 112 rather than 113.
            // Cost 100 and margin 12.5 gives 112.5, which rounds up to 113.
            return Math.Ceiling(Math.Round(costPerUnit * (1 + marginPct / 100), 4));
        }

        /// <summary>Next batch name for the fiscal year, by its starting year in BS:
        /// B2080-0001, B2080-0002 ... B2081-0001 ...</summary>
        public static string NextBatchName(long fyId)
        {
            // The year is the first four characters of the fiscal year's start date as
            // NepaliDate.ToBS writes it. Today's date is used when the fiscal year is not found.
            FiscalYear fy = FiscalYearService.Get(fyId);
            string year = fy == null ? NepaliDate.ToBS(DateTime.Today).Substring(0, 4) : NepaliDate.ToBS(fy.Start).Substring(0, 4);
            string prefix = "B" + year + "-";
            int max = 0;
            // Takes the highest numeric suffix among existing batch names with this prefix and
            // adds one. Example: B2080-0001 and B2080-0007 lead to B2080-0008. Suffixes that are
            // not numbers are skipped. Names made by DefaultBatch have no dash after the year, so
            // they never match.
            foreach (DataRow r in App.Db.Query("SELECT DISTINCT batch_no FROM invoice_items WHERE batch_no LIKE ?", prefix + "%").Rows)
            {
                int n; if (int.TryParse(Convert.ToString(r[0]).Substring(prefix.Length), out n) && n > max) max = n;
            }
            return prefix + (max + 1).ToString("0000");
        }

        /// <summary>Type (VAT / Purchase) of the last purchase bill of a party, for initial display.</summary>
        public static string LastBillType(long partyId)
        {
            // Only the party's latest purchase bill counts, by date and then id. With no purchase
            // bill the result is "V".
            object o = App.Db.Scalar(
                "SELECT bill_type FROM invoices WHERE party_id=? AND inv_type='P' ORDER BY inv_date DESC, id DESC LIMIT 1", partyId);
            return Convert.ToString(o) == "P" ? "P" : "V";
        }

        public static long Save(Invoice inv)
        {
            // The licence is checked first. Sales bills and sales returns need the sales
            // permission; purchases and purchase returns need the purchase permission.
            License.EnsureWritable();
            Perm.Require(inv.Type == "S" || inv.Type == "SR" ? "sales" : "purchase",
                         (inv.Type == "S" || inv.Type == "SR") ? "enter sales bills / returns" : "enter purchase bills / returns");
            // An existing bill must still exist, must not be cancelled, and must pass
            // Perm.CheckEdit, which is given its creation time and print count.
            if (inv.Id > 0)
            {
                DataTable old = App.Db.Query("SELECT cancelled, created_at, print_count FROM invoices WHERE id=?", inv.Id);
                if (old.Rows.Count == 0) throw new BizException("Invoice no longer exists.");
                if (Convert.ToInt64(old.Rows[0]["cancelled"]) == 1)
                    throw new BizException("This " + inv.TypeName.ToLower() + " is cancelled. A cancelled bill cannot be changed.");
                Perm.CheckEdit(inv.IsReturn ? "return" : "bill", old.Rows[0]["created_at"],
                               Convert.ToInt64(old.Rows[0]["print_count"]), "change");
                // Once a bill has been printed, changing it needs a written reason. SaveCore
                // stores that reason with the EDIT audit entry.
                if (Convert.ToInt64(old.Rows[0]["print_count"]) > 0 && string.IsNullOrWhiteSpace(inv.EditReason))
                    throw new BizException("This bill is already printed. Please write why it is being changed (kept in the audit trail).");
            }

            // Returns leave here after the checks above. The rest of Save handles sales and
            // purchase bills only.
            if (inv.IsReturn) return SaveReturn(inv);

            // A bill with returns against it cannot be changed (its lines/batches would vanish under its returns).
            if (inv.Id > 0) EnsureNoReturns(inv.Id, "edit");

            if (inv.PartyId <= 0)
                throw new BizException(inv.Type == "S" ? "Please select a customer." : "Please select a supplier.");
            if (string.IsNullOrWhiteSpace(inv.No)) throw new BizException("Invoice number is required.");

            // Special party "Cancelled" - a sales bill recorded against a cancelled bill number.
            // Zero value, no line items; the number just reserves a gap in the sequence.
            string kind = PartyService.Kind(inv.PartyId);
            // A bill under the 'Cancelled' party only reserves a sales number. It has no lines and
            // uses mode Others, and its remark defaults to "Cancelled".
            if (kind == "Cancelled")
            {
                if (inv.Type != "S") throw new BizException("'Cancelled' can only be used for sales invoices.");
                inv.Lines.Clear();
                inv.PaymentMode = "Others";
                inv.BankLedgerId = null;
                if (string.IsNullOrWhiteSpace(inv.Remarks)) inv.Remarks = "Cancelled";
            }
            else
            {
                // Every other bill needs at least one line. Others is reserved for cancelled
                // bills, and only Bank keeps a bank ledger.
                if (inv.Lines.Count == 0) throw new BizException("Add at least one product line.");
                if (kind == "CashSales")
                {
                    // cash party is always recorded as cash, whatever mode was picked
                    inv.PaymentMode = "Cash";
                    inv.BankLedgerId = null;
                }
                if (inv.PaymentMode == "Others") throw new BizException("Payment mode 'Others' is only for cancelled bills.");
                if (inv.PaymentMode != "Bank") inv.BankLedgerId = null;
            }

            // l.Amount comes from the InvoiceLine model. The discount may equal the full line
            // amount but cannot be more than it.
            foreach (InvoiceLine l in inv.Lines)
            {
                if (l.Qty <= 0) throw new BizException("Quantity must be greater than zero (" + l.ProductText + ").");
                if (l.Rate < 0) throw new BizException("Rate cannot be negative (" + l.ProductText + ").");
                if (l.Discount < 0 || l.Discount > l.Amount)
                    throw new BizException("Discount must be between 0 and the line amount (" + l.ProductText + ").");
            }

            // A sales bill cannot be an import and carries none of the purchase-only line fields.
            // These are cleared before the tax rules run.
            if (inv.Type == "S") { inv.IsImport = false; inv.Expenses.Clear(); foreach (InvoiceLine l in inv.Lines) { l.Customs = 0; l.AllocExp = 0; l.VatOverride = null; l.SP = 0; } }
            // The tax rules apply only to "S" and "P"; see ApplyTaxRules.
            ApplyTaxRules(inv);

            // A purchase that is not an import loses its expenses, customs ledger, customs,
            // allocated expenses and manual VAT.
            if (!inv.IsImport) { inv.Expenses.Clear(); inv.CustomsLedgerId = null; foreach (InvoiceLine l in inv.Lines) { l.Customs = 0; l.AllocExp = 0; l.VatOverride = null; } }
            foreach (InvoiceLine l in inv.Lines)
            {
                // Batch names are trimmed so that " B1" and "B1" count as the same batch in
                // EnsureBatchStock.
                l.Batch = (l.Batch ?? "").Trim();
                if (l.Customs < 0 || l.SP < 0 || (l.VatOverride.HasValue && l.VatOverride.Value < 0))
                    throw new BizException("Customs, VAT and selling price cannot be negative (" + l.ProductText + ").");
                // a purchase line left without a batch name gets the default batch of the bill date
                if (inv.Type == "P" && l.Batch == "") l.Batch = DefaultBatch(inv.Date);
            }

            // Each import expense needs both ledgers and a positive amount. Customs plus VAT above
            // zero also needs the ledger that was paid.
            if (inv.IsImport)
            {
                foreach (ExpenseLine e in inv.Expenses)
                {
                    if (e.LedgerId <= 0 || e.PaidFromId <= 0)
                        throw new BizException("Each import expense needs an expense ledger and a 'paid from' ledger.");
                    if (e.Amount <= 0) throw new BizException("Import expense amounts must be greater than zero.");
                }
                if (inv.Customs + inv.Vat > 0 && !inv.CustomsLedgerId.HasValue)
                    throw new BizException("Select who was paid the customs duty and VAT (Cash, Bank or clearing agent).");
                // Expenses are spread only after they pass validation, so AllocExp is final before
                // the totals are saved.
                AllocateExpenses(inv);
            }

            // The fiscal year must be open for the new date. SaveCore separately checks the date
            // already stored.
            CheckFyOpen(inv.FyId, inv.Date);
            // A zero total is allowed only for the 'Cancelled' party's number-reserving bills.
            if (kind != "Cancelled" && inv.Total <= 0) throw new BizException("Bill amount must be greater than zero. (Only bills of the 'Cancelled' party can have zero value.)");

            // A party typed Supplier cannot be on a sales bill, and one typed Customer cannot be
            // on a purchase. Any other party_type passes both checks.
            DataRow party = PartyService.Get(inv.PartyId);
            if (party == null) throw new BizException("Party not found.");
            string pType = (string)party["party_type"];
            if (inv.Type == "S" && pType == "Supplier") throw new BizException("The selected party is a Supplier only, not a Customer.");
            if (inv.Type == "P" && pType == "Customer") throw new BizException("The selected party is a Customer only, not a Supplier.");

            // No duplicate bill number: per fiscal year for sales, per supplier for purchase
            if (inv.Type == "S")
            {
                // Sales numbers are unique across the fiscal year. Purchase numbers only need to
                // be unique per supplier within the year, since two suppliers can use the same
                // number.
                if (App.Db.ScalarLong("SELECT COUNT(*) FROM invoices WHERE inv_type='S' AND fy_id=? AND inv_no=? AND id<>?",
                        inv.FyId, inv.No.Trim(), inv.Id) > 0)
                    throw new BizException("Sales invoice number " + inv.No + " already exists in this fiscal year.");
            }
            else
            {
                if (App.Db.ScalarLong("SELECT COUNT(*) FROM invoices WHERE inv_type='P' AND fy_id=? AND party_id=? AND inv_no=? AND id<>?",
                        inv.FyId, inv.PartyId, inv.No.Trim(), inv.Id) > 0)
                    throw new BizException("Purchase bill " + inv.No + " from this supplier is already entered.");
            }

            // Expiry date is mandatory for a product that has the expiry date switch on
            if (inv.Type == "P" && App.UseExpiry)
                foreach (InvoiceLine l in inv.Lines)
                    if (!l.Expiry.HasValue && App.Db.ScalarLong("SELECT has_expiry FROM products WHERE id=?", l.ProductId) == 1)
                        throw new BizException("Please enter the expiry date (BS) for " + l.ProductText + ".");

            // These are the products on the new lines. For an edit, SaveCore also adds the
            // products on the old lines before checking stock.
            var products = new HashSet<long>();
            foreach (InvoiceLine l in inv.Lines) products.Add(l.ProductId);

            // If SaveCore fails after its insert has set a new id, the object's id is restored to
            // its earlier value before the exception is rethrown.
            long keepId = inv.Id;
            try { SaveCore(inv, products); }
            catch { inv.Id = keepId; throw; }
            return inv.Id;
        }

        /// <summary>When set, sales bills and sales returns must be in date order within a fiscal year.</summary>
        public static bool DateOrder = true;

        /// <summary>
        /// Keeps sales bills and sales returns in date order within a fiscal year, with order
        /// judged by row id.
        /// </summary>
        private static void CheckDateOrder(Invoice inv)
        {
            // The static DateOrder flag turns this check off for the whole application.
            if (!DateOrder) return;
            // Purchases and purchase returns are never checked.
            if (inv.Type != "S" && inv.Type != "SR") return;
            string what = inv.Type == "S" ? "sales bill" : "sales return";

            // For an edit, the previous bill is the latest date among lower ids. A new bill is
            // compared with every bill of its type in the year. Example: if the last sales bill is
            // dated on the 10th, a new one dated the 9th is refused, while one on the 10th passes.
            object prev = App.Db.Scalar("SELECT MAX(inv_date) FROM invoices WHERE inv_type=? AND fy_id=? AND id<>?" +
                                 (inv.Id > 0 ? " AND id<?" : ""),
                inv.Id > 0 ? new object[] { inv.Type, inv.FyId, inv.Id, inv.Id }
                           : new object[] { inv.Type, inv.FyId, inv.Id });
            if (prev != null && !(prev is DBNull) && inv.Date < App.ParseDate(prev))
                throw new BizException("The date cannot be before the previous " + what + " (" + NepaliDate.ToBS(prev) +
                    " BS).\n" + (inv.Type == "S" ? "Sales bills" : "Sales returns") + " must be in date order.");

            // An edited bill also cannot move past the earliest date among the bills saved after
            // it.
            if (inv.Id > 0)
            {
                object next = App.Db.Scalar("SELECT MIN(inv_date) FROM invoices WHERE inv_type=? AND fy_id=? AND id>?",
                    inv.Type, inv.FyId, inv.Id);
                if (next != null && !(next is DBNull) && inv.Date > App.ParseDate(next))
                    throw new BizException("The date cannot be after the next " + what + " (" + NepaliDate.ToBS(next) +
                        " BS).\n" + (inv.Type == "S" ? "Sales bills" : "Sales returns") + " must be in date order.");
            }
        }

        /// <summary>
        /// Writes the bill and reposts it. The caller must already have validated the bill and
        /// filled affected with the products on the new lines.
        /// </summary>
        private static void SaveCore(Invoice inv, HashSet<long> affected)
        {
            // Date order and the snapshot for the audit trail are taken before the transaction
            // starts.
            CheckDateOrder(inv);
            bool isNew = inv.Id <= 0;
            string before = isNew ? null : Audit.InvoiceSnapshot(App.Db, inv.Id);

            App.Db.InTransaction(() =>
            {
                // For an edit, the fiscal year of the date already stored must also be open, so a
                // bill cannot be moved out of a closed year. The linked cheque must still be
                // editable.
                if (inv.Id > 0)
                {
                    DataTable old = App.Db.Query("SELECT fy_id, inv_date, inv_type FROM invoices WHERE id=?", inv.Id);
                    if (old.Rows.Count == 0) throw new BizException("Invoice no longer exists.");
                    CheckFyOpen((long)old.Rows[0]["fy_id"], App.ParseDate(old.Rows[0]["inv_date"]));
                    ChequeService.EnsureEditable(App.Db.Scalar("SELECT cheque_id FROM invoices WHERE id=?", inv.Id));
                    // Products on the old lines are added so that taking a product off a bill
                    // still triggers its stock check.
                    foreach (DataRow r in App.Db.Query("SELECT product_id FROM invoice_items WHERE invoice_id=?", inv.Id).Rows)
                        affected.Add((long)r[0]);

                    // The header is updated in place. The lines and expenses are deleted and
                    // inserted again below, so item ids change on every edit.
                    App.Db.Exec(@"UPDATE invoices SET fy_id=?, inv_no=?, inv_date=?, party_id=?, gross_amount=?, discount=?,
                                taxable_amount=?, vat_amount=?, grand_total=?, remarks=?, payment_mode=?, bank_ledger_id=?,
                                is_import=?, customs_ledger_id=?, customs_total=?, other_exp_total=?, ref_invoice_id=?, updated_at=datetime('now','localtime')
                                WHERE id=?",
                        inv.FyId, inv.No.Trim(), inv.Date, inv.PartyId, inv.Gross, inv.Discount, inv.Taxable, inv.Vat,
                        inv.Total, inv.Remarks, inv.PaymentMode, inv.BankLedgerId, inv.IsImport ? 1 : 0,
                        inv.CustomsLedgerId, inv.Customs, inv.OtherExp, inv.RefInvoiceId, inv.Id);
                    App.Db.Exec("DELETE FROM invoice_items WHERE invoice_id=?", inv.Id);
                    App.Db.Exec("DELETE FROM invoice_expenses WHERE invoice_id=?", inv.Id);
                }
                else
                {
                    // The insert assigns inv.Id. created_by is null when there is no session.
                    inv.Id = App.Db.Insert(
                        "INSERT INTO invoices(inv_type,fy_id,inv_no,inv_date,party_id,gross_amount,discount,taxable_amount," +
                        "vat_amount,grand_total,remarks,payment_mode,bank_ledger_id,is_import,customs_ledger_id,customs_total," +
                        "other_exp_total,created_by,ref_invoice_id) VALUES(?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?)",
                        inv.Type, inv.FyId, inv.No.Trim(), inv.Date, inv.PartyId, inv.Gross, inv.Discount, inv.Taxable,
                        inv.Vat, inv.Total, inv.Remarks, inv.PaymentMode, inv.BankLedgerId, inv.IsImport ? 1 : 0,
                        inv.CustomsLedgerId, inv.Customs, inv.OtherExp,
                        App.Session == null ? (object)null : App.Session.UserId, inv.RefInvoiceId);
                }

                foreach (InvoiceLine l in inv.Lines)
                {
                    // Amounts and VAT come from the line model. The expiry is stored, as formatted
                    // by App.D, only on purchase lines.
                    App.Db.Exec(@"INSERT INTO invoice_items(invoice_id,product_id,qty,rate,amount,discount,taxable,
                                vat_rate,vat_amount,line_total,batch_no,sp,customs,alloc_exp,vat_manual,expiry_date,ref_item_id)
                                VALUES(?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?)",
                        inv.Id, l.ProductId, l.Qty, l.Rate, l.Amount, l.Discount, l.Taxable, l.VatRate, l.Vat, l.Total,
                        l.Batch, l.SP, l.Customs, l.AllocExp, l.VatOverride.HasValue ? 1 : 0,
                        inv.Type == "P" && l.Expiry.HasValue ? (object)App.D(l.Expiry.Value) : (object)null, l.RefItemId);
                    // a selling price entered on a purchase line becomes the product's sales price
                    if (inv.Type == "P" && l.SP > 0)
                        App.Db.Exec("UPDATE products SET sales_price=? WHERE id=?", l.SP, l.ProductId);
                }
                // Expenses are saved only after Save has validated them.
                foreach (ExpenseLine e in inv.Expenses)
                    App.Db.Exec("INSERT INTO invoice_expenses(invoice_id,ledger_id,paid_from_id,amount) VALUES(?,?,?,?)",
                        inv.Id, e.LedgerId, e.PaidFromId, e.Amount);

                // bill type settings
                App.Db.Exec("UPDATE invoices SET bill_type=?, margin=?, supplier_total=?, vat_in_cost=? WHERE id=?",
                    inv.BillType ?? "V", inv.Margin, inv.SupplierTotal, inv.VatInCost ? 1 : 0, inv.Id);

                // The stock checks run after every write, so the balances already include this
                // bill. A failure here throws inside the transaction.
                EnsureNoNegativeStock(affected);
                // The batch check runs only for sales and purchase returns; see EnsureBatchStock.
                EnsureBatchStock(inv);

                // store a copy of the party's name/PAN/address on the bill, so it still prints the party
                // exactly as it was recorded even if the party is later edited
                App.Db.Exec("UPDATE invoices SET party_name=(SELECT name FROM parties WHERE id=invoices.party_id), "
                    + "party_pan=(SELECT pan FROM parties WHERE id=invoices.party_id), "
                    + "party_address=(SELECT address FROM parties WHERE id=invoices.party_id) WHERE id=?", inv.Id);

                // Posting happens only after the lines, totals and party copy are in place. The
                // order is: posting, cheque sync, AfterPosting for the bill date, then the ADD or
                // EDIT audit entry.
                Accounting.PostInvoice(App.Db, inv.Id);
                ChequeService.SyncInvoice(inv.Id, inv.PaymentMode, inv.Cheque);
                Accounting.AfterPosting(inv.Date);
                if (isNew) Audit.Invoice("ADD", inv.Id);
                else Audit.Invoice("EDIT", inv.Id, string.IsNullOrWhiteSpace(inv.EditReason) ? ""
                    : "Reason: " + inv.EditReason.Trim(), before);
            });
        }

        /// <summary>
        /// Marks a bill as cancelled rather than removing it. Its lines stay, but stock and the
        /// accounts then treat it as zero.
        /// </summary>
        public static void Cancel(long id, string reason)
        {
            License.EnsureWritable();
            Perm.Require("cancel", "cancel bills");
            // The party_kind join lets a 'Cancelled'-party bill be refused, since it already
            // stands for a cancelled number.
            DataTable t = App.Db.Query("SELECT i.*, p.party_kind FROM invoices i JOIN parties p ON p.id=i.party_id WHERE i.id=?", id);
            if (t.Rows.Count == 0) throw new BizException("Invoice no longer exists.");
            DataRow r = t.Rows[0];
            string type = (string)r["inv_type"], what = TypeName(type).ToLower();
            if (Convert.ToInt64(r["cancelled"]) == 1)
                throw new BizException("This " + what + " is already cancelled.");
            if ((string)r["party_kind"] == "Cancelled")
                throw new BizException("This bill number is already recorded as a 'Cancelled' bill (zero value).");
            // The reason must be at least three characters after trimming.
            if (string.IsNullOrWhiteSpace(reason) || reason.Trim().Length < 3)
                throw new BizException("Please write the reason for cancelling.");

            DateTime date = App.ParseDate(r["inv_date"]);
            // The fiscal year must be open for the bill's own date.
            CheckFyOpen((long)r["fy_id"], date);
            // Only active returns block cancelling a sales or purchase bill. A return itself can
            // be cancelled directly.
            if (type == "S" || type == "P")
            {
                // a bill with active returns must have them cancelled first
                EnsureNoReturns(id, "cancel", true);
            }
            // The cheque is checked before any write.
            ChequeService.EnsureEditable(r["cheque_id"]);

            // Cancelling a purchase or sales return takes stock away, so the products are
            // rechecked after the flag is set.
            var affected = new HashSet<long>();
            foreach (DataRow d in App.Db.Query("SELECT product_id FROM invoice_items WHERE invoice_id=?", id).Rows)
                affected.Add((long)d[0]);

            App.Db.InTransaction(() =>
            {
                // Cancelled items count as zero in EnsureNoNegativeStock, and PostInvoice then
                // reposts the bill for the accounts.
                App.Db.Exec("UPDATE invoices SET cancelled=1, cancel_reason=?, cancelled_by=?, " +
                            "cancelled_at=datetime('now','localtime') WHERE id=?",
                            reason.Trim(), App.Session == null ? (object)null : App.Session.UserId, id);
                ChequeService.OnDelete(r["cheque_id"]);
                EnsureNoNegativeStock(affected);
                Accounting.PostInvoice(App.Db, id);
                Accounting.AfterPosting(date);
                Audit.Invoice("CANCEL", id, "Reason: " + reason.Trim());
            });
        }

        /// <summary>Count and record a bill / credit/debit note / report print. The first print is the
        /// original; afterwards everything is logged as a copy.</summary>
        public static void MarkPrinted(long id, string how)
        {
            // Does nothing without an id or a database.
            if (id <= 0 || App.Db == null) return;
            try
            {
                App.Db.InTransaction(() =>
                {
                    // The count is raised first and then read back, so n includes this print: 1 is
                    // logged as the original and every later print as a copy.
                    App.Db.Exec("UPDATE invoices SET print_count=print_count+1, last_print_at=datetime('now','localtime') WHERE id=?", id);
                    DataTable t = App.Db.Query("SELECT inv_type, inv_no, print_count FROM invoices WHERE id=?", id);
                    if (t.Rows.Count == 0) return;
                    long n = Convert.ToInt64(t.Rows[0]["print_count"]);
                    Audit.Log("Activity", "PRINT", Audit.TypeName((string)t.Rows[0]["inv_type"]), id, (string)t.Rows[0]["inv_no"],
                              how + " - " + (n == 1 ? "original" : "copy of original, print no. " + n));
                });
            }
            catch { /* printing must never fail because of this */ }
        }

        /// <summary>
        /// Removes a bill completely. Only the main user may do this, and only when the bill has no
        /// returns at all, not even cancelled ones.
        /// </summary>
        public static void Delete(long id)
        {
            License.EnsureWritable();
            UserService.RequireMain();
            DataTable old = App.Db.Query("SELECT fy_id, inv_date FROM invoices WHERE id=?", id);
            // An unknown id returns without an error.
            if (old.Rows.Count == 0) return;
            // The fiscal year of the bill's stored date must be open.
            CheckFyOpen((long)old.Rows[0]["fy_id"], App.ParseDate(old.Rows[0]["inv_date"]));
            EnsureNoReturns(id, "delete");

            // These products are collected before the delete, since their lines go with the bill.
            var affected = new HashSet<long>();
            foreach (DataRow r in App.Db.Query("SELECT product_id FROM invoice_items WHERE invoice_id=?", id).Rows)
                affected.Add((long)r[0]);

            App.Db.InTransaction(() =>
            {
                // The cheque is handled, and the bill's snapshot is logged, while the row still
                // exists.
                ChequeService.OnDelete(App.Db.Scalar("SELECT cheque_id FROM invoices WHERE id=?", id));
                // keep a copy of the bill in the audit trail before it is removed
                DataTable info = App.Db.Query("SELECT inv_type, inv_no FROM invoices WHERE id=?", id);
                Audit.Log("Change", "DELETE", Audit.TypeName((string)info.Rows[0]["inv_type"]),
                          id, (string)info.Rows[0]["inv_no"], "Deleted. Copy of the bill is kept here.",
                          Audit.InvoiceSnapshot(App.Db, id));
                // vouchers recorded as cancellations of this bill go too
                App.Db.Exec("DELETE FROM vouchers WHERE cancel_of=?", id);
                // The stock check then runs on balances without this bill.
                App.Db.Exec("DELETE FROM invoices WHERE id=?", id);
                EnsureNoNegativeStock(affected);
                // AfterPosting is called with the deleted bill's own date.
                Accounting.AfterPosting(App.ParseDate(old.Rows[0]["inv_date"]));
            });
        }

        // ---------------------------------------------------------------
        // Defaults & helpers
        // ---------------------------------------------------------------
        public static string DefaultBatch(DateTime d)
        {
            // Turns the BS date into digits only. When that gives 8 characters, the first two are
            // dropped, leaving B plus YYMMDD: "2080-04-12" becomes "B800412". Any other length
            // falls back to the Gregorian yyMMdd.
            string bs = NepaliDate.ToBS(d).Replace("-", "");     // YYYYMMDD
            return "B" + (bs.Length == 8 ? bs.Substring(2) : d.ToString("yyMMdd")); // B + YYMMDD by default
        }

        /// <summary>
        /// Splits the other import expenses (customs is tracked separately) over the bill in proportion
        /// to each line's taxable amount (amount after discount). The last line takes the rounding remainder.
        /// </summary>
        public static void AllocateExpenses(Invoice inv)
        {
            // Only OtherExp is shared out. Customs stays on each line.
            double pool = inv.OtherExp;                                  // customs is tracked separately, not pooled
            double totalTaxable = 0;
            // The total taxable amount is the base for each line's share.
            foreach (InvoiceLine l in inv.Lines) totalTaxable += l.Taxable;

            double allocated = 0;
            for (int i = 0; i < inv.Lines.Count; i++)
            {
                InvoiceLine l = inv.Lines[i];
                // With no taxable amount or nothing to share, every line gets zero.
                if (totalTaxable <= 0 || pool <= 0) { l.AllocExp = 0; continue; }
                // Example: 100 shared over three equal lines gives 33.33, 33.33 and 34.34? No:
                // 33.33, 33.33 and 33.34. The last line takes 100 minus what was already given, so
                // the shares always add up to the pool.
                if (i == inv.Lines.Count - 1) l.AllocExp = App.R2(pool - allocated);   // take remainder
                else l.AllocExp = App.R2(pool * l.Taxable / totalTaxable);
                allocated += l.AllocExp;
            }
        }

        /// <summary>
        /// Checks that no batch used on this bill goes below zero. It runs after the lines are
        /// written, so the balances already include them.
        /// </summary>
        private static void EnsureBatchStock(Invoice inv)
        {
            // Setting App.AllowNegativeStock skips both stock checks.
            if (App.AllowNegativeStock) return;
            // only sales and purchase returns take stock out of a batch
            if (inv.Type != "S" && inv.Type != "PR") return;
            // Each product and batch pair is checked once. Lines without a batch are not checked
            // here.
            var seen = new HashSet<string>();
            foreach (InvoiceLine l in inv.Lines)
            {
                string key = l.ProductId + "|" + l.Batch;
                if (l.Batch == "" || !seen.Add(key)) continue;
                // Each row is matched by batch name, and only a balance below -1e-7 fails.
                foreach (DataRow r in ProductService.Batches(l.ProductId).Rows)
                {
                    if ((string)r["Batch"] == l.Batch && Convert.ToDouble(r["Balance"]) < -0.0000001)
                        throw new BizException("Not enough stock in batch " + l.Batch + " of " + l.ProductText + ".\n" +
                            "Batch balance would become " + Convert.ToDouble(r["Balance"]).ToString("#,##0.###") + ".");
                }
            }
        }

        /// <summary>
        /// Collects every product whose total stock would go negative and reports them all in one
        /// exception.
        /// </summary>
        private static void EnsureNoNegativeStock(IEnumerable<long> productIds)
        {
            if (App.AllowNegativeStock) return;
            var bad = new List<string>();
            foreach (long pid in productIds)
            {
                // Balance = opening stock, plus purchases and sales returns, minus sales and
                // purchase returns, with cancelled bills counted as zero. Example: opening 5,
                // purchase 10, sale 12 gives 3.
                DataTable t = App.Db.Query(
                    "SELECT p.code || ' - ' || p.name, p.unit, (p.opening_stock + COALESCE((SELECT SUM((CASE WHEN i.cancelled=1 THEN 0 WHEN i.inv_type IN ('P','SR') THEN 1 ELSE -1 END) * it.qty) " +
                    "FROM invoice_items it JOIN invoices i ON i.id=it.invoice_id WHERE it.product_id=p.id),0)) FROM products p WHERE p.id=?",
                    pid);
                // A product id with no row is skipped.
                if (t.Rows.Count == 0) continue;
                double bal = Convert.ToDouble(t.Rows[0][2]);
                // The -1e-7 margin ignores floating-point leftovers. The message lines use the
                // invariant culture.
                if (bal < -0.0000001)
                    bad.Add(string.Format(System.Globalization.CultureInfo.InvariantCulture,
                        "  {0}: stock would become {1:N2} {2}", t.Rows[0][0], bal, t.Rows[0][1]));
            }
            if (bad.Count > 0)
                throw new BizException("Not enough stock. This entry would make stock negative:\n\n" +
                    string.Join("\n", bad.ToArray()) + "\n\n(An administrator can allow negative stock in Settings.)");
        }

        // ---------------------------------------------------------------
        // Registers (sales register / purchase register)
        // ---------------------------------------------------------------
        public static DataTable Register(string type, long? fyId, DateTime? from, DateTime? to, long? partyId, string invNo)
        {
            // A cancelled bill stays in the register as a single 'Cancelled' line (all amount columns zero).
            // Returns are listed with the bills, with negative amounts.
            string sql =
                "SELECT i.id, i.inv_date AS Date, i.inv_no AS [Invoice No], COALESCE(NULLIF(i.party_name,''), p.name) || CASE WHEN i.cancelled=1 THEN ' (Cancelled)' ELSE '' END AS Party, " +
                "COALESCE(i.party_pan, p.pan) AS [PAN/VAT], i.gross_amount*(CASE WHEN i.cancelled=1 THEN 0 WHEN i.inv_type IN ('SR','PR') THEN -1 ELSE 1 END) AS Gross, i.discount*(CASE WHEN i.cancelled=1 THEN 0 WHEN i.inv_type IN ('SR','PR') THEN -1 ELSE 1 END) AS Discount, i.taxable_amount*(CASE WHEN i.cancelled=1 THEN 0 WHEN i.inv_type IN ('SR','PR') THEN -1 ELSE 1 END) AS Taxable, " +
                "i.vat_amount*(CASE WHEN i.cancelled=1 THEN 0 WHEN i.inv_type IN ('SR','PR') THEN -1 ELSE 1 END) AS VAT, i.grand_total*(CASE WHEN i.cancelled=1 THEN 0 WHEN i.inv_type IN ('SR','PR') THEN -1 ELSE 1 END) AS [Grand Total], f.name AS FY, CASE WHEN i.cancelled=1 THEN 'Cancelled' ELSE p.party_kind END AS Kind, " +
                "i.payment_mode AS Mode, CASE WHEN i.cancelled=1 THEN 'Cancelled: ' || COALESCE(i.cancel_reason,'') ELSE i.remarks END AS Remarks, i.is_import AS Imp, " +
                "i.inv_type AS IType, COALESCE((SELECT o.inv_no FROM invoices o WHERE o.id=i.ref_invoice_id),'') AS RefNo, " +
                "COALESCE((SELECT SUM(x.taxable + x.customs) FROM invoice_items x WHERE x.invoice_id=i.id AND x.vat_amount=0),0)*(CASE WHEN i.cancelled=1 THEN 0 WHEN i.inv_type IN ('SR','PR') THEN -1 ELSE 1 END) AS Exempt, " +
                "COALESCE((SELECT SUM(x.taxable + x.customs) FROM invoice_items x WHERE x.invoice_id=i.id AND x.vat_amount>0),0)*(CASE WHEN i.cancelled=1 THEN 0 WHEN i.inv_type IN ('SR','PR') THEN -1 ELSE 1 END) AS VatTaxable " +
                "FROM invoices i JOIN parties p ON p.id=i.party_id JOIN fiscal_years f ON f.id=i.fy_id " +
                "WHERE i.inv_type IN (?,?)";
            // Lists the type together with its returns, for example "S" and "SR". Each amount is
            // multiplied by 0 for a cancelled bill and by -1 for a return. Exempt and VatTaxable
            // split taxable plus customs by whether a line's VAT amount is zero.
            var prm = new List<object> { type, type + "R" };
            // Each filter is added only when it is given, with its parameter appended in the same
            // order as its placeholder.
            if (fyId.HasValue) { sql += " AND i.fy_id=?"; prm.Add(fyId.Value); }
            if (from.HasValue) { sql += " AND i.inv_date>=?"; prm.Add(from.Value); }
            if (to.HasValue) { sql += " AND i.inv_date<=?"; prm.Add(to.Value); }
            if (partyId.HasValue) { sql += " AND i.party_id=?"; prm.Add(partyId.Value); }
            // The bill number filter is a contains-match on the trimmed text.
            if (!string.IsNullOrWhiteSpace(invNo)) { sql += " AND i.inv_no LIKE ?"; prm.Add("%" + invNo.Trim() + "%"); }
            // Rows are sorted by date and then id, the same order CheckDateOrder enforces for
            // sales.
            sql += " ORDER BY i.inv_date, i.id";
            return App.Db.Query(sql, prm.ToArray());
        }
    }
}

/*
 * Keeps the books for invoices and fiscal years. Sales, purchase and return bills become vouchers
 * with balanced debit and credit lines, and cancelled bills get a mirror voucher. Balances come
 * from a cached table of running daily totals per ledger, which is rebuilt whenever the database
 * revision changes. Balance-sheet ledgers start from the newest opening voucher when one exists,
 * while income and expense ledgers restart at each fiscal-year start. Closing a year writes the
 * next year's opening voucher from the closing balances, and then rewrites every later opening so
 * the chain of years stays consistent. Ledger and group edits check permissions and are logged to
 * the audit trail.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using System.Globalization;

namespace Zenretra.Core
{
    public static class Accounting
    {
        /// <summary>
        /// Earliest date used as the start of a range when there is no opening voucher or fiscal
        /// year to start from, so every posted line falls inside the range.
        /// </summary>
        public static readonly DateTime Beginning = new DateTime(1900, 1, 1);

        /// <summary>
        /// Resolves a ledger by its system_key and throws a BizException when it is missing, so a
        /// posting can never silently use ledger 0.
        /// </summary>
        public static long LedgerByKey(Db db, string key)
        {
            object o = db.Scalar("SELECT id FROM ledgers WHERE system_key=?", key);
            if (o == null)
                throw new BizException("System ledger '" + key + "' is missing from the chart of accounts.");
            return (long)o;
        }

        /// <summary>
        /// Returns the party's ledger, creating it through SyncPartyLedger the first time a party
        /// is used, so callers always get a valid ledger id.
        /// </summary>
        public static long PartyLedger(Db db, long partyId)
        {
            object o = db.Scalar("SELECT id FROM ledgers WHERE party_id=?", partyId);
            return o == null ? SyncPartyLedger(db, partyId) : (long)o;
        }

        // Create/refresh the ledger tied to a party. Looks the party up by ID, so
        // opening one party can never create a "duplicate" ledger.
        public static long SyncPartyLedger(Db db, long partyId)
        {
            // The party row is the source of truth: name, group, opening balance, Dr/Cr type and
            // active flag are copied onto the ledger on every call.
            DataTable p = db.Query("SELECT name, party_type, opening_balance, balance_type, active FROM parties WHERE id=?", partyId);
            if (p.Rows.Count == 0) throw new BizException("Party not found.");
            DataRow r = p.Rows[0];
            // Suppliers go under the CREDITORS group and every other party type goes under
            // DEBTORS.
            string gKey = (string)r["party_type"] == "Supplier" ? "CREDITORS" : "DEBTORS";
            long gid = db.ScalarLong("SELECT id FROM account_groups WHERE system_key=?", gKey);
            string name = (string)r["name"];
            object exist = db.Scalar("SELECT id FROM ledgers WHERE party_id=?", partyId);

            // If another ledger already holds that name, the party's ledger gets a
            // numbered name instead. The party keeps its own name everywhere it is displayed.
            string ledName = name;
            // Tries the plain name, then "Shop (2)", "Shop (3)" and so on until no other ledger
            // has it. The party's own ledger is excluded, so re-syncing an unchanged party keeps
            // its current name.
            for (int n2 = 2; db.ScalarLong("SELECT COUNT(*) FROM ledgers WHERE name=? AND (party_id IS NULL OR party_id<>?)", ledName, partyId) > 0; n2++)
                ledName = name + " (" + n2 + ")";

            if (exist == null)
                return db.Insert("INSERT INTO ledgers(name,group_id,party_id,opening_balance,opening_type,active) VALUES(?,?,?,?,?,?)",
                    ledName, gid, partyId, r["opening_balance"], r["balance_type"], r["active"]);
            db.Exec("UPDATE ledgers SET name=?, group_id=?, opening_balance=?, opening_type=?, active=? WHERE id=?",
                ledName, gid, r["opening_balance"], r["balance_type"], r["active"], exist);
            return (long)exist;
        }

        // Next free voucher number for a type in a fiscal year. Numbers keep their
        // own sequence per year and are checked against what is already there.
        public static string NextVoucherNo(Db db, long fyId, string type)
        {
            // Starts at the count of existing vouchers plus one and steps up past any taken
            // number. For example, with 4 PU vouchers and PU-0005 already used, the result is
            // PU-0006.
            long n = db.ScalarLong("SELECT COUNT(*) FROM vouchers WHERE fy_id=? AND v_type=?", fyId, type) + 1;
            while (true)
            {
                string candidate = type + "-" + n.ToString("0000");
                if (db.ScalarLong("SELECT COUNT(*) FROM vouchers WHERE fy_id=? AND v_type=? AND v_no=?", fyId, type, candidate) == 0) return candidate;
                n++;
            }
        }

        // Invoices auto-post their voucher here.
        // Cancelled bills are handled separately: post the original bill first, then mirror it backwards.
        public static void PostInvoice(Db db, long invoiceId)
        {
            // Order matters: the reversal copies the lines of the original voucher, so the
            // original must be rebuilt first.
            PostInvoiceCore(db, invoiceId);
            PostCancelReversal(db, invoiceId);
        }

        // When a sale/purchase bill is cancelled, its voucher is not deleted.
        // Instead a mirror (reverse) voucher is created/updated on the SAME date as the original,
        // with every line of the original voucher and debit and credit swapped.
        // If the bill is no longer cancelled, the reversal voucher is removed again.
        static void PostCancelReversal(Db db, long invoiceId)
        {
            // The reversal voucher is found through cancel_of, while the original is found through
            // invoice_id. The two links never overlap.
            object existingRev = db.Scalar("SELECT id FROM vouchers WHERE cancel_of=?", invoiceId);
            DataTable inv = db.Query("SELECT cancelled, cancel_reason FROM invoices WHERE id=?", invoiceId);
            object origVidRaw = db.Scalar("SELECT id FROM vouchers WHERE invoice_id=?", invoiceId);
            bool cancelled = inv.Rows.Count > 0 && Convert.ToInt64(inv.Rows[0]["cancelled"]) == 1;

            // Also covers a bill whose original voucher was just deleted by PostInvoiceCore, for
            // example a zero total. A reversal with nothing to reverse is removed.
            if (!cancelled || origVidRaw == null)
            {
                if (existingRev != null) db.Exec("DELETE FROM vouchers WHERE id=?", existingRev);
                return;
            }

            DataRow orig = db.Query("SELECT * FROM vouchers WHERE id=?", origVidRaw).Rows[0];
            string revNarration = "CANCELLED - " + Convert.ToString(orig["narration"]) + " - Reason: " + Convert.ToString(inv.Rows[0]["cancel_reason"]);

            object revId;
            if (existingRev == null)
            {
                // The reversal takes the original number plus "-C". If that number is already used
                // in the same year and type, the invoice id is appended, e.g. SV-12-C becomes
                // SV-12-C57.
                string revNo = (string)orig["v_no"] + "-C";
                if (db.ScalarLong("SELECT COUNT(*) FROM vouchers WHERE fy_id=? AND v_type=? AND v_no=?", orig["fy_id"], orig["v_type"], revNo) > 0)
                    revNo = revNo + invoiceId;
                revId = db.Insert("INSERT INTO vouchers(fy_id,v_type,v_no,v_date,narration,cancel_of,created_by) VALUES(?,?,?,?,?,?,?)",
                    orig["fy_id"], orig["v_type"], revNo, orig["v_date"], revNarration, invoiceId,
                    (App.Session == null ? (object)null : App.Session.UserId));
            }
            else
            {
                revId = existingRev;
                // The reversal is re-dated and re-yeared to match the original, and its lines are
                // rebuilt from scratch so they always mirror the current original.
                db.Exec("UPDATE vouchers SET fy_id=?, v_date=?, narration=? WHERE id=?", orig["fy_id"], orig["v_date"], revNarration, revId);
                db.Exec("DELETE FROM voucher_lines WHERE voucher_id=?", revId);
            }

            // Selecting cr into dr and dr into cr swaps every line. The reversal then nets each
            // ledger movement of the original to exactly zero on the same date.
            db.Exec(@"INSERT INTO voucher_lines(voucher_id,ledger_id,dr,cr,narration)
                      SELECT ?, ledger_id, cr, dr, 'Cancelled: ' || COALESCE(narration,'')
                      FROM voucher_lines WHERE voucher_id=? ORDER BY id",
                    revId, origVidRaw);
        }

        static void PostInvoiceCore(Db db, long invoiceId)
        {
            DataTable t = db.Query(@"SELECT i.*, p.name AS pname, p.party_kind FROM invoices i
                                     JOIN parties p ON p.id=i.party_id WHERE i.id=?", invoiceId);
            // An invoice without a matching party row posts nothing and leaves any existing
            // voucher as it is.
            if (t.Rows.Count == 0) return;
            DataRow i = t.Rows[0];
            string type = (string)i["inv_type"];
            object vid = db.Scalar("SELECT id FROM vouchers WHERE invoice_id=?", invoiceId);
            double grand = Convert.ToDouble(i["grand_total"]), taxable = Convert.ToDouble(i["taxable_amount"]), vat = Convert.ToDouble(i["vat_amount"]);
            // A cancelled party kind or a non-positive total removes the voucher, whose id is then
            // looked up again by PostCancelReversal.
            if ((string)i["party_kind"] == "Cancelled" || grand <= 0)
            {
                if (vid != null) db.Exec("DELETE FROM vouchers WHERE id=?", vid);
                return;
            }
            bool isRet = (type == "SR" || type == "PR");
            // S maps to voucher type SV and P maps to PU. Return types SR and PR keep their own
            // code as the voucher type.
            string vtype = (type == "S" ? "SV" : type == "P" ? "PU" : type);
            long fy = (long)i["fy_id"];
            // Returns name the bill they are against. refNo stays empty for sales and purchases.
            string refNo = isRet ? Convert.ToString(db.Scalar("SELECT inv_no FROM invoices WHERE id=?", i["ref_invoice_id"])) : string.Empty;
            string narration = isRet
                ? (type == "SR" ? "Sales return (credit note) " : "Purchase return (debit note) ") + i["inv_no"] + " against bill " + refNo + " - " + i["pname"] +
                  " (" + (Convert.ToString(i["payment_mode"]) == "Credit" ? "adjusted in party account" : "refund " + i["payment_mode"]) + ")"
                : (type == "S" ? "Sales bill " : "Purchase bill ") + i["inv_no"] + " - " + i["pname"] + " (" + i["payment_mode"] + ")";

            if (vid == null)
            {
                // Purchases get their own PU sequence from NextVoucherNo. Other types reuse the
                // invoice number and append "/" plus the invoice id when that number is already
                // used in the year and type.
                string vno = (type == "P") ? NextVoucherNo(db, fy, "PU") : (string)i["inv_no"];
                if (type != "P" && db.ScalarLong("SELECT COUNT(*) FROM vouchers WHERE fy_id=? AND v_type=? AND v_no=?", fy, vtype, vno) > 0)
                    vno = vno + "/" + invoiceId;
                vid = db.Insert("INSERT INTO vouchers(fy_id,v_type,v_no,v_date,narration,invoice_id,created_by) VALUES(?,?,?,?,?,?,?)",
                    fy, vtype, vno, i["inv_date"], narration, invoiceId, (App.Session == null ? (object)null : App.Session.UserId));
            }
            else
            {
                // On repost, non-purchase vouchers take the invoice number again so they follow
                // edits to inv_no. Purchase numbers, once assigned, are kept.
                db.Exec("UPDATE vouchers SET fy_id=?, v_date=?, narration=?" + (type != "P" ? ", v_no=?" : "") + " WHERE id=?",
                        type != "P" ? new object[] { fy, i["inv_date"], narration, i["inv_no"], vid } : new object[] { fy, i["inv_date"], narration, vid });
                db.Exec("DELETE FROM voucher_lines WHERE voucher_id=?", vid);
            }

            long partyLedger = PartyLedger(db, (long)i["party_id"]);
            long vatLedger = LedgerByKey(db, "VAT");
            string pay = (string)i["payment_mode"];
            // A paymentLedger of 0 means no settlement lines are added, so the bill stays open on the
            // party ledger. This happens for Credit, for Cheque on a return, and for any other
            // mode.
            long paymentLedger = 0;
            if (pay == "Cash") paymentLedger = LedgerByKey(db, "CASH");
            else if (pay == "Bank") paymentLedger = i["bank_ledger_id"] is DBNull ? LedgerByKey(db, "BANK") : (long)i["bank_ledger_id"];
            else if (pay == "Cheque" && !isRet) paymentLedger = LedgerByKey(db, type == "S" ? "CHQ_HAND" : "CHQ_ISSUED");

            // Amounts are rounded to two places, and a line whose debit and credit both round to
            // zero is skipped. Callers can therefore pass zero VAT or zero customs without writing
            // empty lines.
            Action<long, double, double, string> line = delegate(long l, double dr, double cr, string n)
            {
                if (App.R2(dr) == 0 && App.R2(cr) == 0) return;
                db.Exec("INSERT INTO voucher_lines(voucher_id,ledger_id,dr,cr,narration) VALUES(?,?,?,?,?)",
                        vid, l, App.R2(dr), App.R2(cr), n);
            };

            // Worked example with taxable 200, VAT 26 and grand 226: Sales Return Dr 200, VAT Dr
            // 26, Party Cr 226. A refund then adds Party Dr 226 and payment ledger Cr 226.
            if (type == "SR") // SALES RETURN: Sales Return Dr / VAT Dr / Party Cr, refund Party Dr + Cash Cr
            {
                line(LedgerByKey(db, "SALES_RET"), taxable, 0, "Sales return against " + refNo);
                line(vatLedger, vat, 0, "VAT on sales return");
                line(partyLedger, 0, grand, "Credit note " + i["inv_no"]);
                if (paymentLedger > 0) { line(partyLedger, grand, 0, "Refund paid"); line(paymentLedger, 0, grand, "Refund paid"); }
            }
            else if (type == "PR") // PURCHASE RETURN
            {
                line(partyLedger, grand, 0, "Debit note " + i["inv_no"]);
                // When VAT is part of cost, the whole grand total is credited to PURCH_RET and no
                // VAT line is written, which mirrors the VAT-in-cost purchase below.
                if (Convert.ToInt64(i["vat_in_cost"]) == 1)
                    line(LedgerByKey(db, "PURCH_RET"), 0, grand, "Purchase return against " + refNo + " (VAT in cost)");
                else
                {
                    line(LedgerByKey(db, "PURCH_RET"), 0, taxable, "Purchase return against " + refNo);
                    line(vatLedger, 0, vat, "VAT on purchase return");
                }
                if (paymentLedger > 0) { line(paymentLedger, grand, 0, "Refund received"); line(partyLedger, 0, grand, "Refund received"); }
            }
            else if (type == "S") // SALES
            {
                // Worked example with grand 226, taxable 200 and VAT 26: Party Dr 226, Sales Cr
                // 200, VAT Cr 26. A cash sale adds Cash Dr 226 and Party Cr 226, so the party nets
                // to zero.
                line(partyLedger, grand, 0, "Bill amount");
                line(LedgerByKey(db, "SALES"), 0, taxable, "Sales");
                line(vatLedger, 0, vat, "VAT 13%");
                if (paymentLedger > 0) { line(paymentLedger, grand, 0, "Received against bill"); line(partyLedger, 0, grand, "Received against bill"); }
            }
            else // PURCHASE
            {
                // Import: the supplier is owed only the goods value. Customs duty and VAT are
                // debited to their own ledgers and credited to the ledger that paid them.
                if (Convert.ToInt64(i["is_import"]) == 1)
                {
                    double cust = Convert.ToDouble(i["customs_total"]);
                    line(LedgerByKey(db, "PURCHASE"), taxable, 0, "Import purchase (goods value)");
                    line(LedgerByKey(db, "CUSTOMS"), cust, 0, "Customs duty");
                    line(vatLedger, vat, 0, "VAT paid at customs");
                    line(partyLedger, 0, taxable, "Goods value");
                    if (cust + vat > 0)
                    {
                        // The paying ledger for customs is customs_ledger_id when set and CASH
                        // otherwise. Duty 50 plus VAT 30 gives one credit of 80.
                        long payingLedger = i["customs_ledger_id"] is DBNull ? LedgerByKey(db, "CASH") : (long)i["customs_ledger_id"];
                        line(payingLedger, 0, cust + vat, "Customs duty + VAT");
                    }
                    // Each extra import expense is a self-balancing pair: the expense ledger is
                    // debited and the paying ledger is credited.
                    foreach (DataRow ex in db.Query("SELECT ledger_id, paid_from_id, amount FROM invoice_expenses WHERE invoice_id=? ORDER BY id", invoiceId).Rows)
                    {
                        double a = Convert.ToDouble(ex["amount"]);
                        line((long)ex["ledger_id"], a, 0, "Import expense");
                        line((long)ex["paid_from_id"], 0, a, "Import expense");
                    }
                    // Payment against an import bill settles only the goods value, because customs
                    // and expenses were paid separately above.
                    if (paymentLedger > 0) { line(partyLedger, taxable, 0, "Paid against bill"); line(paymentLedger, 0, taxable, "Paid against bill"); }
                }
                else if (Convert.ToInt64(i["vat_in_cost"]) == 1)
                {
                    line(LedgerByKey(db, "PURCHASE"), grand, 0, "Purchase (VAT bill, VAT not claimable - in cost)");
                    line(partyLedger, 0, grand, "Bill amount");
                    if (paymentLedger > 0) { line(partyLedger, grand, 0, "Paid against bill"); line(paymentLedger, 0, grand, "Paid against bill"); }
                }
                else
                {
                    line(LedgerByKey(db, "PURCHASE"), taxable, 0, "Purchase");
                    line(vatLedger, vat, 0, "VAT 13%");
                    line(partyLedger, 0, grand, "Bill amount");
                    if (paymentLedger > 0) { line(partyLedger, grand, 0, "Paid against bill"); line(paymentLedger, 0, grand, "Paid against bill"); }
                }
            }
        }

        // ----- Reporting core (single source of truth for all statements) -----
        public static List<LedgerInfo> Ledgers(bool includeInactive = true)
        {
            // Groups are loaded once into a map. Every group_id and parent_id must exist in it, or
            // the lookup throws KeyNotFoundException.
            Dictionary<long, DataRow> groups = new Dictionary<long, DataRow>();
            foreach (DataRow g in App.Db.Query("SELECT * FROM account_groups").Rows) groups[(long)g["id"]] = g;
            List<LedgerInfo> res = new List<LedgerInfo>();
            foreach (DataRow l in App.Db.Query("SELECT * FROM ledgers" + (includeInactive ? "" : " WHERE active=1") + " ORDER BY name").Rows)
            {
                DataRow grp = groups[(long)l["group_id"]];
                // Walks parent links up to the root group, which supplies the top-level name and
                // sort order used to arrange statements.
                DataRow top = grp;
                while (!(top["parent_id"] is DBNull)) top = groups[(long)top["parent_id"]];
                // Turns the stored amount and type into one signed figure: 500 Cr becomes -500 and
                // 500 Dr becomes 500.
                double op = Convert.ToDouble(l["opening_balance"]);
                res.Add(new LedgerInfo
                {
                    Id = (long)l["id"], Name = (string)l["name"], GroupId = (long)grp["id"], GroupName = (string)grp["name"],
                    TopGroupId = (long)top["id"], TopGroupName = (string)top["name"], Nature = (string)grp["nature"],
                    Report = (string)grp["report"], GroupKey = grp["system_key"] as string, SystemKey = l["system_key"] as string,
                    GroupSort = Convert.ToInt32(grp["sort"]), TopSort = Convert.ToInt32(top["sort"]),
                    PartyId = l["party_id"] is DBNull ? (long?)null : (long)l["party_id"],
                    OpeningNetDr = ((string)l["opening_type"] == "Dr" ? op : -op)
                });
            }
            return res;
        }

        /// <summary>
        /// Dates holds a ledger's posting days in ascending order, and Cum[i] is the net debit
        /// total through Dates[i]. Both lists always have the same length.
        /// </summary>
        class DayTotals { public List<string> Dates = new List<string>(); public List<double> Cum = new List<double>(); }
        /// <summary>
        /// Cache shared by all report calls. It is valid only while _daysDb is the same App.Db
        /// instance and _daysRev equals its Revision.
        /// </summary>
        static Dictionary<long, DayTotals> _days;
        static Db _daysDb;
        static long _daysRev = -1;

        // Running totals per ledger: dates in order plus the cumulative net (Dr) after each day.
        // Built once per database change, so every report after that is a quick lookup, not a re-read.
        static Dictionary<long, DayTotals> Days()
        {
            if (_days != null && ReferenceEquals(_daysDb, App.Db) && _daysRev == App.Db.Revision) return _days;
            var d = new Dictionary<long, DayTotals>();
            // The query groups lines by ledger and day and sorts them by ledger then date, so each
            // ledger's list fills in order and the running sum can be built in one pass.
            foreach (DataRow r in App.Db.Query("SELECT vl.ledger_id, v.v_date, SUM(vl.dr) - SUM(vl.cr) FROM voucher_lines vl JOIN vouchers v ON v.id=vl.voucher_id GROUP BY vl.ledger_id, v.v_date ORDER BY vl.ledger_id, v.v_date").Rows)
            {
                long id = (long)r[0];
                DayTotals dt;
                if (!d.TryGetValue(id, out dt)) d[id] = dt = new DayTotals();
                int n = dt.Dates.Count;
                dt.Dates.Add(Convert.ToString(r[1]));
                // Example: daily nets of +100, -30 and +50 give Cum values of 100, 70 and 120.
                dt.Cum.Add((n > 0 ? dt.Cum[n - 1] : 0) + Convert.ToDouble(r[2]));
            }
            _days = d; _daysDb = App.Db; _daysRev = App.Db.Revision;
            return d;
        }

        // Net(Dr) of a ledger up to and including a date key.
        static double CumTo(DayTotals t, string key)
        {
            // Binary search for the last date at or before key. If every date is later, at stays
            // -1 and the result is 0.
            int a = 0, b = t.Dates.Count - 1, at = -1;
            while (a <= b)
            {
                int m = (a + b) / 2;
                // Ordinal comparison gives date order only when stored v_date values and App.D
                // keys share one format that sorts like a date.
                if (string.CompareOrdinal(t.Dates[m], key) <= 0) { at = m; a = m + 1; }
                else b = m - 1;
            }
            return at < 0 ? 0 : t.Cum[at];
        }

        public static Dictionary<long, double> Movement(DateTime from, DateTime to)
        {
            Dictionary<long, double> res = new Dictionary<long, double>();
            if (to < from) return res;
            // Subtracting the cumulative total at the day before from from the total at to gives
            // the movement inside the closed range. For example, 120 at to minus 70 at the day
            // before gives 50.
            string toKey = App.D(to); string fromMinus = App.D(from.AddDays(-1));
            foreach (KeyValuePair<long, DayTotals> kv in Days())
            {
                DayTotals t = kv.Value;
                // Ledgers with no postings overlapping the range are skipped, so they are absent
                // from the result instead of present with 0. Get treats absent ids as 0.
                if (t.Dates.Count == 0 || string.CompareOrdinal(t.Dates[0], toKey) > 0 || string.CompareOrdinal(t.Dates[t.Dates.Count - 1], App.D(from)) < 0) continue;
                res[kv.Key] = CumTo(t, toKey) - CumTo(t, fromMinus);
            }
            return res;
        }

        static double Get(Dictionary<long, double> d, long id) { double v; return d.TryGetValue(id, out v) ? v : 0; }

        public static double StockValue(DateTime asOf)
        {
            return App.R2(StockService.TotalValue(asOf, true));
        }

        // Start date of the newest year with an opening voucher, not after d, if there is one.
        public static DateTime? CarryBase(DateTime d)
        {
            // The opening voucher is the starting point, so balances read from that year's start
            // do not need anything older.
            object o = App.Db.Scalar("SELECT MAX(f.start_date) FROM fiscal_years f JOIN vouchers v ON v.fy_id=f.id AND v.is_opening=1 WHERE f.start_date<=?", d);
            if (o == null || o is DBNull) return null;
            return App.ParseDate(o);
        }

        // net balances (Dr positive) per ledger as of date
        public static Dictionary<long, double> BalancesAsOf(DateTime asOf)
        {
            DateTime? carry = CarryBase(asOf);
            // For balance-sheet ledgers, movement is counted from the carry base, whose opening
            // voucher already holds earlier history. Without a carry base it is counted from the
            // beginning.
            Dictionary<long, double> m = Movement(carry.HasValue ? carry.Value : Beginning, asOf);
            FiscalYear fy = FiscalYearService.ForDate(asOf);
            // Income and expense ledgers count only movement inside the fiscal year containing
            // asOf, so they restart at zero each year.
            Dictionary<long, double> pl = Movement(fy == null ? Beginning : fy.Start, asOf);
            Dictionary<long, double> res = new Dictionary<long, double>();
            foreach (LedgerInfo l in Ledgers())
            {
                // The ledger's own opening field is used only when no opening voucher exists.
                // Otherwise the voucher already carries that amount, and adding the field too
                // would count it twice.
                res[l.Id] = App.R2(l.IsBS ? (carry.HasValue ? 0 : l.OpeningNetDr) + Get(m, l.Id) : Get(pl, l.Id));
            }
            return res;
        }

        // Balance brought forward at the start of a period (for a statement).
        public static double OpeningBalance(LedgerInfo l, DateTime from)
        {
            if (l.IsBS)
            {
                DateTime? carry = CarryBase(from);
                // A statement starting on or before the carry start opens at zero, because the
                // opening voucher dated at that start is inside the period. Later starts add
                // movement from the carry start up to the day before.
                if (carry.HasValue) return from <= carry.Value ? 0 : Get(Movement(carry.Value, from.AddDays(-1)), l.Id);
                return l.OpeningNetDr + Get(Movement(Beginning, from.AddDays(-1)), l.Id);
            }
            FiscalYear fy = FiscalYearService.ForDate(from);
            DateTime yearStart = fy == null ? Beginning : fy.Start;
            // Example: for a period starting on the fiscal year's start, an expense ledger opens
            // at 0. Starting a month later, it opens with that first month's movement.
            return from <= yearStart ? 0 : Get(Movement(yearStart, from.AddDays(-1)), l.Id);
        }

        // ----- Fiscal year closing -----
        static bool HasOpening(long fyId)
        {
            return App.Db.ScalarLong("SELECT COUNT(*) FROM vouchers WHERE fy_id=? AND is_opening=1", fyId) > 0;
        }

        // Balance sheet lines carried forward at the end of a year. Stock is kept on its own
        // ledger (STOCK_OB), set to the real stock value, and retained income takes whatever
        // is left over - so stock and profit are never blended into one account.
        public static Dictionary<long, double> OpeningLines(FiscalYear fy)
        {
            // Balances are taken at the closing year's last day. Income and expense ledgers are
            // skipped below, because their result reaches the new year only through retained
            // income.
            Dictionary<long, double> bals = BalancesAsOf(fy.End);
            long stockLed = LedgerByKey(App.Db, "STOCK_OB");
            long retId = LedgerByKey(App.Db, "RETAINED");
            Dictionary<long, double> lines = new Dictionary<long, double>();
            double sum = 0;
            foreach (LedgerInfo l in Ledgers())
            {
                // The stock ledger's posted balance is ignored and replaced below by the computed
                // stock value.
                if (!l.IsBS || l.Id == stockLed) continue;
                double b = App.R2(Get(bals, l.Id));
                // Balances under half a paisa are dropped, so zero ledgers add no opening lines.
                if (Math.Abs(b) < 0.005) continue;
                lines[l.Id] = b;
                sum += b;
            }
            double stock = StockValue(fy.End);
            if (Math.Abs(stock) >= 0.005) { lines[stockLed] = stock; sum += stock; }
            // Retained takes its own balance minus the sum of all lines, so the lines total
            // exactly zero. Example: Cash 1000, Party -400, Retained -200 and stock 500 give sum
            // 900 and a new Retained of -1100.
            lines[retId] = App.R2(Get(lines, retId) - sum);
            if (Math.Abs(lines[retId]) < 0.005) lines.Remove(retId);
            return lines;
        }

        static void WriteOpening(FiscalYear fy, FiscalYear next)
        {
            Dictionary<long, double> lines = OpeningLines(fy);
            // Each year has at most one opening voucher. It is reused and its lines rebuilt, so
            // repeated closing never duplicates it.
            object vid = App.Db.Scalar("SELECT id FROM vouchers WHERE fy_id=? AND is_opening=1", next.Id);
            string narr = "Opening balances brought forward from FY " + fy.Name;
            if (vid == null)
                vid = App.Db.Insert("INSERT INTO vouchers(fy_id,v_type,v_no,v_date,narration,is_opening,created_by) VALUES(?,?,?,?,?,1,?)",
                    next.Id, "JV", "OB-" + next.Name, next.Start, narr, (App.Session == null ? (object)null : App.Session.UserId));
            else
            {
                App.Db.Exec("UPDATE vouchers SET v_date=?, narration=? WHERE id=?", next.Start, narr, vid);
                App.Db.Exec("DELETE FROM voucher_lines WHERE voucher_id=?", vid);
            }
            foreach (KeyValuePair<long, double> kv in lines)
            {
                double b = App.R2(kv.Value);
                if (Math.Abs(b) < 0.005) continue;
                // Positive amounts are written as debits and negative amounts as credits, all with
                // the narration "Balance b/d".
                App.Db.Exec("INSERT INTO voucher_lines(voucher_id,ledger_id,dr,cr,narration) VALUES(?,?,?,?,?)",
                    vid, kv.Key, b > 0 ? b : 0.0, b < 0 ? -b : 0.0, "Balance b/d");
            }
        }

        // The year right after fy, if one covers that date.
        static FiscalYear NextYear(FiscalYear fy) { return FiscalYearService.ForDate(fy.End.AddDays(1)); }

        public static string CloseYear(long fyId)
        {
            License.EnsureWritable();
            UserService.RequireMain();
            FiscalYear fy = FiscalYearService.Get(fyId);
            if (fy == null) throw new BizException("Fiscal year not found.");
            // Closing must go oldest first, because each opening depends on the previous year's
            // closing balances.
            foreach (FiscalYear y in FiscalYearService.All())
                if (y.Start < fy.Start && !y.Closed)
                    throw new BizException("Please close fiscal year " + y.Name + " first.\nYears are closed in order, oldest first, so that every opening balance is correct.");

            FiscalYear next = NextYear(fy);
            if (next != null && next.Closed) throw new BizException("Fiscal year " + next.Name + " is already closed. Reopen it first.");

            int m, d; int bsYear;
            // The start date is converted to a year and month used below to suggest the next
            // year's name when it has to be created.
            NepaliDate.FromAD(fy.Start, out bsYear, out m, out d);
            // Backup first, every time - cheap insurance before re-writing opening balances.
            string backup = BackupService.Create(DataPaths.BackupDir, "before_close_FY" + fy.Name.Replace("/", "-"));
            string msg = "";
            App.Db.InTransaction(delegate
            {
                if (next == null)
                {
                    // If the month from FromAD is 4 or later, the next year is suggested from
                    // bsYear+1, otherwise from bsYear. The start is then forced to the day after fy ends,
                    // so the years stay contiguous.
                    next = FiscalYearService.SuggestNepali(m >= 4 ? bsYear + 1 : bsYear);
                    if (next.Start != fy.End.AddDays(1)) next.Start = fy.End.AddDays(1);
                    FiscalYearService.Save(next);
                    msg += "Fiscal year " + next.Name + " was created.\n";
                }
                // Read before WriteOpening, so the message can tell whether an opening was created
                // or replaced.
                bool had = HasOpening(next.Id);
                WriteOpening(fy, next);
                FiscalYearService.SetClosed(fy.Id, true);
                // Later years that already have openings are rewritten, because this year's
                // closing figures feed their openings.
                RefreshFollowing(next);
                // Closing stock is recomputed for the message and matches the STOCK_OB line
                // written by OpeningLines.
                msg += "Fiscal year " + fy.Name + " is closed (locked).\nOpening voucher OB-" + next.Name + " was " + (had ? "updated" : "created")
                    + " with closing stock Rs " + StockValue(fy.End).ToString("#,##0.00") + " as opening stock.\nBackup: " + backup;
            });
            return msg;
        }

        public static void ReopenYear(long fyId)
        {
            License.EnsureWritable();
            UserService.RequireMain();
            FiscalYear fy = FiscalYearService.Get(fyId);
            // A missing or already open year is ignored and nothing is thrown.
            if (fy == null || !fy.Closed) return;
            foreach (FiscalYear y in FiscalYearService.All())
                if (y.Start > fy.Start && y.Closed) throw new BizException("Fiscal year " + y.Name + " is closed. Reopen the latest closed year first (" + y.Name + ").");
            FiscalYearService.SetClosed(fyId, false);
        }

        // Rewrites opening balances of the years that follow fy, in order, so a
        // change to an older year does not leave the years after it inconsistent.
        public static void RefreshFollowing(FiscalYear fy)
        {
            FiscalYear cur = fy;
            // Walks forward one year at a time and stops at the first year without an opening
            // voucher or when no next year exists. The 50-step limit bounds the walk.
            for (int i = 0; i < 50; i++)
            {
                FiscalYear next = NextYear(cur);
                if (next == null || !HasOpening(next.Id)) return;
                WriteOpening(cur, next);
                cur = next;
            }
        }

        // Callers that change postings outside Accounting.PostInvoice, and old data
        // entered straight into the database (no closing step involved).
        public static void AfterPosting(DateTime date)
        {
            FiscalYear fy = FiscalYearService.ForDate(date);
            // Postings dated in a year change that year's closing, so every following opening is
            // rebuilt from it.
            if (fy != null) RefreshFollowing(fy);
        }

        public static void AfterOpeningChange()
        {
            List<FiscalYear> fys = FiscalYearService.All();
            // Starts from the last year in the order FiscalYearService.All returns.
            if (fys.Count > 0) RefreshFollowing(fys[fys.Count - 1]);
        }

        // Years whose opening voucher no longer matches the closing balances of the
        // year before them - what a manual edit would have left behind.
        public static List<string> StaleOpenings()
        {
            List<string> stale = new List<string>();
            List<FiscalYear> fys = FiscalYearService.All();
            // Sorted by start date, so both the list of stale years and the closed-year check
            // below follow calendar order.
            fys.Sort(delegate(FiscalYear a, FiscalYear b) { return a.Start.CompareTo(b.Start); });
            foreach (FiscalYear y in fys)
            {
                if (!HasOpening(y.Id)) continue;
                FiscalYear prev = FiscalYearService.ForDate(y.Start.AddDays(-1));
                // An opening voucher with no year before it cannot be checked and is reported with
                // a note.
                if (prev == null) { stale.Add(y.Name + " (no previous year)"); continue; }
                Dictionary<long, double> want = OpeningLines(prev);
                Dictionary<long, double> have = new Dictionary<long, double>();
                foreach (DataRow r in App.Db.Query("SELECT vl.ledger_id, SUM(vl.dr)-SUM(vl.cr) FROM voucher_lines vl JOIN vouchers v ON v.id=vl.voucher_id WHERE v.fy_id=? AND v.is_opening=1 GROUP BY vl.ledger_id", y.Id).Rows)
                    have[(long)r[0]] = Convert.ToDouble(r[1]);
                // Stale when the ledger sets differ in size, or when any expected amount is off by
                // 0.01 or more from the posted one.
                bool ok = (want.Count == have.Count);
                if (ok) foreach (KeyValuePair<long, double> kv in want) if (Math.Abs(Get(have, kv.Key) - kv.Value) >= 0.01) { ok = false; break; }
                if (!ok) stale.Add(y.Name);
            }
            // A year left open while an older one is closed.
            bool openSeen = false;
            // Once an open year has been seen, the first later closed year is reported, and the
            // scan stops there.
            foreach (FiscalYear y in fys)
            {
                if (!y.Closed) openSeen = true;
                else if (openSeen) { stale.Add(y.Name + " (closed while an earlier year is open)"); break; }
            }
            return stale;
        }

        // Rebuilds every opening voucher from the preceding year's closing balances,
        // oldest year first, and re-closes a year that lost its closed flag.
        public static string RepairOpenings()
        {
            License.EnsureWritable();
            UserService.RequireMain();
            List<FiscalYear> fys = FiscalYearService.All();
            fys.Sort(delegate(FiscalYear a, FiscalYear b) { return a.Start.CompareTo(b.Start); });
            string backup = BackupService.Create(DataPaths.BackupDir, "before_repair");
            int rebuilt = 0;
            App.Db.InTransaction(delegate
            {
                // Once a year is marked closed, any year before it is closed too.
                for (int i = fys.Count - 1; i >= 0; i--)
                    if (fys[i].Closed)
                        for (int k = 0; k < i; k++)
                            if (!fys[k].Closed) { FiscalYearService.SetClosed(fys[k].Id, true); fys[k].Closed = true; }
                // Oldest first, so each rebuilt opening uses a previous year whose own opening was
                // already rebuilt in this pass.
                foreach (FiscalYear y in fys)
                {
                    FiscalYear prev = FiscalYearService.ForDate(y.Start.AddDays(-1));
                    if (prev == null || !HasOpening(y.Id)) continue;
                    WriteOpening(prev, y);
                    rebuilt++;
                }
            });
            return rebuilt + " opening voucher(s) rebuilt from the previous year's closing balances.\nBackup: " + backup;
        }

        public static void SaveOpeningBalance(long ledgerId, double netDr)
        {
            License.EnsureWritable();
            DataTable t = App.Db.Query("SELECT party_id, system_key FROM ledgers WHERE id=?", ledgerId);
            if (t.Rows.Count == 0) return;
            // STOCK_OB is set only by closing from the stock value, so manual opening edits to it
            // are ignored.
            if (t.Rows[0]["system_key"] as string == "STOCK_OB") return;
            double amt = App.R2(Math.Abs(netDr));
            // The sign picks the type: -250 becomes 250 Cr, and zero or positive becomes Dr.
            string typ = netDr < 0 ? "Cr" : "Dr";
            if (!(t.Rows[0]["party_id"] is DBNull))
            {
                long pid = (long)t.Rows[0]["party_id"];
                // Party ledgers take their opening from the party row, so the amount is written
                // there and copied to the ledger by SyncPartyLedger.
                App.Db.Exec("UPDATE parties SET opening_balance=?, balance_type=? WHERE id=?", amt, typ, pid);
                SyncPartyLedger(App.Db, pid);
            }
            else App.Db.Exec("UPDATE ledgers SET opening_balance=?, opening_type=? WHERE id=?", amt, typ, ledgerId);
        }

        public static void SaveOpeningStock(long productId, double qty, double rate)
        {
            License.EnsureWritable();
            // Zero is accepted for both quantity and rate. Only negative values are rejected.
            if (qty < 0 || rate < 0) throw new BizException("Opening quantity and rate cannot be negative.");
            App.Db.Exec("UPDATE products SET opening_stock=?, opening_rate=? WHERE id=?", qty, rate, productId);
        }

        public static string DrCr(double netDr)
        {
            // Values that round to zero show as "0.00" with no side. For example, -1234.5 shows as
            // "1,234.50 Cr".
            if (Math.Abs(netDr) < 0.005) return "0.00";
            return Math.Abs(netDr).ToString("#,##0.00", CultureInfo.InvariantCulture) + (netDr > 0 ? " Dr" : " Cr");
        }

        // ----- Masters (CRUD) -----
        public static DataTable GroupsTable()
        {
            return App.Db.Query("SELECT id, name, parent_id, nature, report, system_key FROM account_groups ORDER BY sort, name");
        }

        public static long SaveLedger(long id, string name, long groupId, double opening, string type)
        {
            License.EnsureWritable();
            Perm.Require("masters", "add or change ledgers");
            // Having a system_key marks a system ledger. Non-admin sessions cannot save it, but
            // saving with no session is not blocked here.
            if (id > 0 && App.Db.Scalar("SELECT system_key FROM ledgers WHERE id=?", id) is string && App.Session != null && !App.Session.IsAdmin)
                throw new BizException("'" + App.Db.Scalar("SELECT name FROM ledgers WHERE id=?", id) + "' is a system ledger used by BRANOLIO's postings and reports.\nOnly the Admin (Owner) can rename it.");
            if (id > 0) Perm.CheckMasterEdit("Ledger", id, "ledger");
            // Snapshots before and after the save let the audit log record a field-by-field diff
            // for edits. Additions are logged as "New ledger".
            string before = id > 0 ? Audit.RowSnapshot(App.Db, "ledgers", id) : null;
            long saved = SaveLedgerInner(id, name, groupId, opening, type);
            string after = Audit.RowSnapshot(App.Db, "ledgers", saved);
            Audit.Log("Change", id > 0 ? "EDIT" : "ADD", "Ledger", saved, name.Trim(),
                before == null ? "New ledger" : Audit.Diff(before, after), after);
            return saved;
        }

        static long SaveLedgerInner(long id, string name, long groupId, double opening, string type)
        {
            if (string.IsNullOrWhiteSpace(name)) throw new BizException("Ledger name is required.");
            if (opening < 0) throw new BizException("Opening balance cannot be negative; use Dr/Cr.");
            // Names are compared after trimming, and the ledger's own id is excluded, so saving an
            // unchanged name passes.
            if (App.Db.ScalarLong("SELECT COUNT(*) FROM ledgers WHERE name=? AND id<>?", name.Trim(), id) > 0)
                throw new BizException("A ledger named '" + name.Trim() + "' already exists.");
            if (id > 0)
            {
                DataTable cur = App.Db.Query("SELECT party_id, system_key FROM ledgers WHERE id=?", id);
                if (!(cur.Rows[0]["party_id"] is DBNull)) throw new BizException("This is a party ledger. Edit it from Parties.");
                if (!(cur.Rows[0]["system_key"] is DBNull) && App.Db.ScalarLong("SELECT group_id FROM ledgers WHERE id=?", id) != groupId)
                    throw new BizException("The group of a system ledger cannot be changed.");
                DataTable c2 = App.Db.Query("SELECT opening_balance, opening_type FROM ledgers WHERE id=?", id);
                double oldOp = Convert.ToDouble(c2.Rows[0]["opening_balance"]);
                // OpeningService.EnsureNotFinal runs only when the amount moves by half a paisa or
                // more, or when a non-zero opening changes its Dr/Cr type.
                if (Math.Abs(oldOp - opening) >= 0.005 || (opening > 0 && (string)c2.Rows[0]["opening_type"] != type))
                    OpeningService.EnsureNotFinal();
                App.Db.Exec("UPDATE ledgers SET name=?, group_id=?, opening_balance=?, opening_type=? WHERE id=?",
                    name.Trim(), groupId, opening, type, id);
                return id;
            }
            string key = App.Db.Scalar("SELECT system_key FROM account_groups WHERE id=?", groupId) as string;
            // Only the group's own key is checked, so new ledgers placed directly under the debtor
            // or creditor groups are refused.
            if (key == "DEBTORS" || key == "CREDITORS") throw new BizException("Customers and suppliers are added from Parties - their ledgers are created automatically.");
            return App.Db.Insert("INSERT INTO ledgers(name,group_id,opening_balance,opening_type) VALUES(?,?,?,?)", name.Trim(), groupId, opening, type);
        }

        public static void DeleteLedger(long id)
        {
            License.EnsureWritable();
            UserService.RequireMain();
            DataTable d = App.Db.Query("SELECT party_id, system_key, name FROM ledgers WHERE id=?", id);
            if (d.Rows.Count == 0) return;
            if (!(d.Rows[0]["system_key"] is DBNull)) throw new BizException("'" + d.Rows[0]["name"] + "' is a system ledger and cannot be deleted.");
            if (!(d.Rows[0]["party_id"] is DBNull)) throw new BizException("Party ledgers are managed from Parties.");
            // Ledgers used by any voucher line are refused, so deletion never strands posted
            // lines.
            if (App.Db.ScalarLong("SELECT COUNT(*) FROM voucher_lines WHERE ledger_id=?", id) > 0) throw new BizException("This ledger has transactions and cannot be deleted.");
            string before = Audit.RowSnapshot(App.Db, "ledgers", id);
            App.Db.Exec("DELETE FROM ledgers WHERE id=?", id);
            Audit.Log("Change", "DELETE", "Ledger", id, (string)d.Rows[0]["name"], "Ledger deleted", before);
        }

        public static long SaveGroup(long id, string name, long parentId)
        {
            License.EnsureWritable();
            Perm.Require("masters", "add or change account groups");
            if (id > 0) Perm.CheckMasterEdit("Account group", id, "account group");
            // The old name is read before saving, so the audit entry can show the rename as "old
            // -> new".
            string oldName = id > 0 ? Convert.ToString(App.Db.Scalar("SELECT name FROM account_groups WHERE id=?", id) ?? "") : null;
            long saved = SaveGroupInner(id, name, parentId);
            Audit.Log("Change", id > 0 ? "EDIT" : "ADD", "Account group", saved, name.Trim(),
                id > 0 ? ("name: " + oldName + " -> " + name.Trim()) : ("New group under " + App.Db.Scalar("SELECT name FROM account_groups WHERE id=?", parentId)));
            return saved;
        }

        static long SaveGroupInner(long id, string name, long parentId)
        {
            if (string.IsNullOrWhiteSpace(name)) throw new BizException("Group name is required.");
            if (App.Db.ScalarLong("SELECT COUNT(*) FROM account_groups WHERE name=? AND id<>?", name.Trim(), id) > 0)
                throw new BizException("A group with this name already exists.");
            // The parent must exist. A new group inherits its nature and report from the parent
            // and sorts one step after it.
            DataTable par = App.Db.Query("SELECT nature, report, sort FROM account_groups WHERE id=?", parentId);
            if (par.Rows.Count == 0) throw new BizException("Select the parent group.");
            if (id > 0)
            {
                // An edit only renames the group. System groups are refused, and the parent is
                // never changed on edit.
                if (App.Db.Scalar("SELECT system_key FROM account_groups WHERE id=?", id) != null) throw new BizException("System groups cannot be changed.");
                App.Db.Exec("UPDATE account_groups SET name=? WHERE id=?", name.Trim(), id);
                return id;
            }
            return App.Db.Insert("INSERT INTO account_groups(name,parent_id,nature,report,sort) VALUES(?,?,?,?,?)",
                name.Trim(), parentId, par.Rows[0]["nature"], par.Rows[0]["report"], Convert.ToInt32(par.Rows[0]["sort"]) + 1);
        }
    }
}

/*
 * Keeps an append-only audit table in which each row is sealed by a keyed SHA-256 over its fields
 * and the previous row's seal, so rows form one chain. Bills and vouchers are turned into labelled
 * text copies and short content fingerprints. Convenience methods use these to log a change
 * together with a readable difference from the earlier copy. Check later replays the chain and
 * re-fingerprints every live bill and voucher against its latest logged fingerprint. Baseline
 * seeds entries for documents that existed before logging began, and List and History read the
 * table back for display.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Security.Cryptography;
using System.Text;

namespace Zenretra.Core
{
    /// <summary>
    /// The audit trail for the owner. Two layers share one table:
    ///  - a change log (who changed what, with a snapshot copy kept) for Sales, Purchase and Voucher work;
    ///  - an activity log for login, logout, backup and restore.
    /// The table is append-only (update/delete blocked in the database) and every row carries a
    /// keyed SHA-256 that chains to the previous row, so edits made outside the app are detectable.
    /// </summary>
    public static class Audit
    {
        const string Secret = "AUDIT_SECRET_PLACEHOLDER"; // evidence seal — do not change, old rows stop verifying

        /// <summary>
        /// Category value for document changes; List filters on this exact text, and Check relies
        /// on it only through entity and doc_hash.
        /// </summary>
        public const string Change = "Change";
        /// <summary>
        /// Category value for login, logout, backup, restore and the audit-start marker written by
        /// Baseline.
        /// </summary>
        public const string Activity = "Activity";

        /// <summary>
        /// Safe to call on every open because every statement uses IF NOT EXISTS. The two indexes
        /// serve History and Baseline lookups by entity and id, and List's date-range filter. The
        /// triggers make the database abort any UPDATE or DELETE on the table, so rows can only be
        /// added.
        /// </summary>
        public static void CreateTable(Db db)
        {
            db.Exec(@"CREATE TABLE IF NOT EXISTS audit_log(
                id INTEGER PRIMARY KEY AUTOINCREMENT,
                at TEXT NOT NULL,
                user_id INTEGER,
                username TEXT NOT NULL DEFAULT '',
                computer TEXT NOT NULL DEFAULT '',
                category TEXT NOT NULL,
                action TEXT NOT NULL,
                entity TEXT NOT NULL DEFAULT '',
                entity_id INTEGER,
                ref TEXT NOT NULL DEFAULT '',
                details TEXT NOT NULL DEFAULT '',
                snapshot TEXT,
                doc_hash TEXT,
                prev_hash TEXT NOT NULL DEFAULT '',
                hash TEXT NOT NULL)");
            db.Exec("CREATE INDEX IF NOT EXISTS ix_audit_entity ON audit_log(entity, entity_id)");
            db.Exec("CREATE INDEX IF NOT EXISTS ix_audit_at ON audit_log(at)");
            db.Exec("CREATE TRIGGER IF NOT EXISTS audit_log_no_update BEFORE UPDATE ON audit_log BEGIN SELECT RAISE(ABORT, 'The audit log cannot be changed.'); END");
            db.Exec("CREATE TRIGGER IF NOT EXISTS audit_log_no_delete BEFORE DELETE ON audit_log BEGIN SELECT RAISE(ABORT, 'The audit log cannot be deleted.'); END");
        }

        /// <summary>Log with the currently open connection. Does nothing when no connection is open.</summary>
        public static void Log(string category, string action, string entity, long? entityId, string refText,
            string details, string snapshot = null, string docHash = null)
        {
            // Without an open connection the event is dropped silently rather than raising an
            // error.
            if (App.Db == null) return;
            Write(App.Db, category, action, entity, entityId, refText, details, snapshot, docHash);
        }

        /// <summary>Activity event (login/logout/backup/restore) for the current user.</summary>
        public static void Act(string action, string details, string entity = "", long? entityId = null, string refText = "")
        {
            // Any exception from logging is swallowed, so a failed audit write never stops the
            // login, backup or restore that called it.
            try { Log(Activity, action, entity, entityId, refText, details); }
            catch { }
        }

        /// <summary>
        /// Builds the row, computes its chained seal and inserts it; every logging path, including
        /// Baseline's marker, ends here.
        /// </summary>
        static void Write(Db db, string category, string action, string entity, long? entityId,
            string refText, string details, string snapshot, string docHash)
        {
            // Local time in a fixed sortable text form; the same text is stored and hashed, so
            // Check can recompute the seal from the column.
            string at = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture);
            // With no session the user id is stored as NULL and hashed as an empty string; Check's
            // S() also turns NULL into empty, so both sides agree.
            object uid = App.Session == null ? (object)null : App.Session.UserId;
            string user = App.Session == null ? string.Empty : App.Session.Username;
            string pc = string.Empty;
            // Environment.MachineName can throw; the computer name then stays empty instead of
            // failing the write.
            try { pc = Environment.MachineName; } catch { }
            // Nulls are turned into empty strings because these columns are NOT NULL and RowHash
            // reads each part's Length, which would fail on null.
            details = details ?? string.Empty;
            refText = refText ?? string.Empty;
            entity = entity ?? string.Empty;

            // previous hash + insert of the new row are one atomic step (rows come from every open window)
            db.InTransaction(delegate {
                // The newest row's seal becomes this row's link. On an empty table Scalar gives
                // null, so the first row chains to an empty string, which is also Check's starting
                // value.
                string prev = Convert.ToString(db.Scalar("SELECT hash FROM audit_log ORDER BY id DESC LIMIT 1") ?? string.Empty);
                // The parts are passed in the same order Check uses when it recomputes; reordering
                // either side makes every row fail verification. Snapshot and doc hash are hashed
                // as empty when null, while the insert still stores NULL.
                string h = RowHash(prev, at, Convert.ToString(uid), user, pc, category, action, entity,
                    entityId.HasValue ? entityId.Value.ToString(CultureInfo.InvariantCulture) : string.Empty,
                    refText, details, snapshot ?? string.Empty, docHash ?? string.Empty);
                db.Exec("INSERT INTO audit_log(at,user_id,username,computer,category,action,entity,entity_id,ref,details,snapshot,doc_hash,prev_hash,hash) VALUES(?,?,?,?,?,?,?,?,?,?,?,?,?,?)",
                    at, uid, user, pc, category, action, entity, entityId, refText, details, snapshot, docHash, prev, h);
            });
        }

        /// <summary>
        /// Each part is written as length, colon, text and a bar, so field boundaries cannot be
        /// shifted: parts "ab","c" give "2:ab|1:c|" while "a","bc" give "1:a|2:bc|", and the two
        /// seals differ. The result is 64 lowercase hex characters.
        /// </summary>
        static string RowHash(params string[] parts)
        {
            using (HMACSHA256 mac = new HMACSHA256(Encoding.UTF8.GetBytes(Secret)))
            {
                StringBuilder sb = new StringBuilder();
                foreach (string p in parts) { sb.Append(p.Length).Append(':').Append(p).Append('|'); }
                byte[] bytes = mac.ComputeHash(Encoding.UTF8.GetBytes(sb.ToString()));
                StringBuilder hex = new StringBuilder();
                foreach (byte b in bytes) { hex.Append(b.ToString("x2")); }
                return hex.ToString();
            }
        }

        /// <summary>
        /// Unkeyed SHA-256 of the text, keeping only the first 16 of 32 bytes, so fingerprints are
        /// 32 hex characters; Check compares them as stored strings.
        /// </summary>
        static string Sha(string s)
        {
            using (SHA256 sha = SHA256.Create())
            {
                byte[] bytes = sha.ComputeHash(Encoding.UTF8.GetBytes(s));
                StringBuilder hex = new StringBuilder();
                for (int i = 0; i < 16; i++) { hex.Append(bytes[i].ToString("x2")); }
                return hex.ToString();
            }
        }

        // rounding is part of the saved document's meaning: 2.0000001 and 2 are the same bill
        static string N(object o)
        {
            // Two decimals after rounding, so 2.0000001 and 2 both give "2.00" and float noise
            // does not change a fingerprint. Null or DBNull gives an empty string.
            return o == null || o is DBNull ? string.Empty : Convert.ToDouble(o).ToString("0.00", CultureInfo.InvariantCulture);
        }
        static string Q(object o)
        {
            // Quantity form with up to three decimals and no trailing zeros: 2 gives "2", 1.5
            // gives "1.5", 0.12345 gives "0.123".
            return o == null || o is DBNull ? string.Empty : Convert.ToDouble(o).ToString("0.###", CultureInfo.InvariantCulture);
        }
        static string S(object o)
        {
            // Invariant-culture text of any value, used for ids, codes and text columns in both
            // fingerprints and copies.
            return o == null || o is DBNull ? string.Empty : Convert.ToString(o, CultureInfo.InvariantCulture);
        }
        static string Money(object o)
        {
            // Display form with thousands separators: 12345.6 gives "12,345.60". Used only in
            // readable copies, never in fingerprints.
            return o == null || o is DBNull ? string.Empty : Convert.ToDouble(o).ToString("#,##0.00", CultureInfo.InvariantCulture);
        }

        public static string TypeName(string t)
        {
            // Maps the stored bill type code to the entity name used in the log. Baseline's SQL
            // lists these exact names, and Check treats any entity not ending in "Voucher" as a
            // bill, so renaming a value breaks both. Unknown codes give "Bill".
            return t == "S" ? "Sales Bill" : t == "P" ? "Purchase Bill" : t == "SR" ? "Sales Return" : t == "PR" ? "Purchase Return" : "Bill";
        }

        // ------------------------------------------------------------------ bill

        public static string InvoiceHash(Db db, long id)
        {
            // An unknown id yields an empty fingerprint rather than an error.
            DataTable inv = db.Query("SELECT * FROM invoices WHERE id=?", id);
            if (inv.Rows.Count == 0) return string.Empty;
            DataRow r = inv.Rows[0];
            StringBuilder sb = new StringBuilder();
            // Only the listed columns take part, in this order, so a column added to invoices is
            // not covered until it is added here. Changing the list or format changes every bill's
            // fingerprint, and Check then reports all earlier logged bills as altered.
            foreach (string f in new string[] { "inv_type", "fy_id", "inv_no", "inv_date", "party_id", "remarks", "payment_mode",
                "bank_ledger_id", "is_import", "ref_invoice_id", "bill_type", "vat_in_cost", "cancelled", "cancel_reason", "customs_ledger_id" })
                sb.Append(S(r[f])).Append('|');
            // Amounts go through N so they are compared at two decimals.
            foreach (string f in new string[] { "gross_amount", "discount", "taxable_amount", "vat_amount", "grand_total", "customs_total", "other_exp_total" })
                sb.Append(N(r[f])).Append('|');
            // Lines are read in id order and each starts with '#'; quantity uses three decimals,
            // amounts two. A line added, removed or reordered therefore changes the fingerprint.
            foreach (DataRow it in db.Query("SELECT product_id,qty,rate,discount,taxable,vat_rate,vat_amount,line_total,batch_no,customs,alloc_exp,expiry_date,ref_item_id FROM invoice_items WHERE invoice_id=? ORDER BY id", id).Rows)
                sb.Append('#').Append(S(it["product_id"])).Append(',').Append(Q(it["qty"])).Append(',').Append(N(it["rate"]))
                  .Append(',').Append(N(it["discount"])).Append(',').Append(N(it["taxable"])).Append(',').Append(N(it["vat_rate"]))
                  .Append(',').Append(N(it["vat_amount"])).Append(',').Append(N(it["line_total"])).Append(',').Append(S(it["batch_no"]))
                  .Append(',').Append(N(it["customs"])).Append(',').Append(N(it["alloc_exp"])).Append(',').Append(S(it["expiry_date"])).Append(',').Append(S(it["ref_item_id"]));
            // Extra expense rows follow, each marked with '$', so an expense cannot be confused
            // with an item line.
            foreach (DataRow ex in db.Query("SELECT ledger_id,paid_from_id,amount FROM invoice_expenses WHERE invoice_id=? ORDER BY id", id).Rows)
                sb.Append('$').Append(S(ex["ledger_id"])).Append(',').Append(S(ex["paid_from_id"])).Append(',').Append(N(ex["amount"]));
            // Hashes the joined text; the result is stored as doc_hash and later compared by
            // Check.
            return Sha(sb.ToString());
        }

        public static string InvoiceSnapshot(Db db, long id)
        {
            // The inner join to parties means a bill whose party row is missing yields an empty
            // copy; fiscal year, bank and referenced bill number are optional lookups.
            DataTable inv = db.Query(
                @"SELECT i.*, p.name AS pname, f.name AS fy, (SELECT name FROM ledgers WHERE id=i.bank_ledger_id) AS bank,
                    (SELECT inv_no FROM invoices o WHERE o.id=i.ref_invoice_id) AS ref_no
                FROM invoices i JOIN parties p ON p.id=i.party_id LEFT JOIN fiscal_years f ON f.id=i.fy_id WHERE i.id=?", id);
            if (inv.Rows.Count == 0) return string.Empty;
            DataRow r = inv.Rows[0];
            StringBuilder sb = new StringBuilder();
            // Each line is "Label: value". Diff and SnapValue split on the first ": ", so labels
            // here must stay stable and unique: Invoice reads "Total", and Diff matches fields by
            // label.
            sb.Append("No: ").Append(S(r["inv_no"])).Append('\n');
            // Shows the date both as converted by NepaliDate.ToBS and as stored.
            sb.Append("Date: ").Append(NepaliDate.ToBS(r["inv_date"])).Append(" BS (").Append(S(r["inv_date"])).Append(")\n");
            sb.Append("Fiscal year: ").Append(S(r["fy"])).Append('\n');
            sb.Append("Party: ").Append(S(r["pname"])).Append('\n');
            // Shown only for returns or other bills that point at an earlier bill.
            if (S(r["ref_no"]) != string.Empty) sb.Append("Against bill: ").Append(S(r["ref_no"])).Append('\n');
            sb.Append("Payment: ").Append(S(r["payment_mode"])).Append(S(r["bank"]) != string.Empty ? " (" + S(r["bank"]) + ")" : string.Empty).Append('\n');
            // Only purchase bills show a bill type: code "P" reads as a PAN bill and anything else
            // as a VAT bill, with an import note when is_import is 1.
            if ((string)r["inv_type"] == "P")
                sb.Append("Bill type: ").Append(S(r["bill_type"]) == "P" ? "PAN bill" : "VAT bill")
                  .Append(Convert.ToInt64(r["is_import"]) == 1 ? ", import" : string.Empty).Append('\n');
            sb.Append("Remarks: ").Append(S(r["remarks"])).Append('\n');
            sb.Append("Gross: ").Append(Money(r["gross_amount"])).Append('\n');
            sb.Append("Discount: ").Append(Money(r["discount"])).Append('\n');
            sb.Append("Taxable: ").Append(Money(r["taxable_amount"])).Append('\n');
            sb.Append("VAT: ").Append(Money(r["vat_amount"])).Append('\n');
            // Customs and other expense lines appear only when non-zero, so Diff reports them as
            // added or removed when they move to or from zero.
            if (Convert.ToDouble(r["customs_total"]) != 0) sb.Append("Customs: ").Append(Money(r["customs_total"])).Append('\n');
            if (Convert.ToDouble(r["other_exp_total"]) != 0) sb.Append("Other expenses: ").Append(Money(r["other_exp_total"])).Append('\n');
            sb.Append("Total: ").Append(Money(r["grand_total"])).Append('\n');
            // A cancelled bill gets a status line with its reason, so cancelling shows up in Diff
            // as a new Status field.
            if (Convert.ToInt64(r["cancelled"]) == 1) sb.Append("Status: CANCELLED - ").Append(S(r["cancel_reason"])).Append('\n');
            int n = 0;
            // Items are numbered from 1 in id order. The "Item n" keys are what Diff recognises as
            // item lines, so the word "Item" must stay.
            foreach (DataRow it in db.Query(
                "SELECT it.*, p.code || ' - ' || p.name AS ptext, p.unit FROM invoice_items it JOIN products p ON p.id=it.product_id WHERE it.invoice_id=? ORDER BY it.id", id).Rows)
                sb.Append("Item ").Append(++n).Append(": ").Append(S(it["ptext"]))
                  .Append(S(it["batch_no"]) != string.Empty ? " | Batch " + S(it["batch_no"]) : string.Empty)
                  .Append(" | Qty ").Append(Q(it["qty"])).Append(' ').Append(S(it["unit"]))
                  .Append(" | Rate ").Append(Money(it["rate"])).Append(" | Disc ").Append(Money(it["discount"]))
                  .Append(" | VAT ").Append(Q(it["vat_rate"])).Append("% | Total ").Append(Money(it["line_total"])).Append('\n');
            return sb.ToString();
        }

        // --------------------------------------------------------------- voucher

        public static string VoucherHash(Db db, long id)
        {
            // The column order of this query is the field order of the fingerprint, because the
            // loop below walks the result's columns.
            DataTable v = db.Query("SELECT fy_id,v_type,v_no,v_date,narration FROM vouchers WHERE id=?", id);
            if (v.Rows.Count == 0) return string.Empty;
            DataRow r = v.Rows[0];
            StringBuilder sb = new StringBuilder();
            foreach (DataColumn c in v.Columns) sb.Append(S(r[c])).Append('|');
            // Lines in id order, each starting with '#', with debit and credit rounded to two
            // decimals.
            foreach (DataRow l in db.Query("SELECT ledger_id,dr,cr,narration FROM voucher_lines WHERE voucher_id=? ORDER BY id", id).Rows)
                sb.Append('#').Append(S(l["ledger_id"])).Append(',').Append(N(l["dr"])).Append(',').Append(N(l["cr"])).Append(',').Append(S(l["narration"]));
            return Sha(sb.ToString());
        }

        public static string VoucherSnapshot(Db db, long id)
        {
            // The fiscal year is optional; a missing voucher yields an empty copy.
            DataTable v = db.Query("SELECT v.*, f.name AS fy FROM vouchers v LEFT JOIN fiscal_years f ON f.id=v.fy_id WHERE v.id=?", id);
            if (v.Rows.Count == 0) return string.Empty;
            DataRow r = v.Rows[0];
            StringBuilder sb = new StringBuilder();
            // The "No" field combines type and number, for example "JV 12".
            sb.Append("No: ").Append(S(r["v_type"])).Append(' ').Append(S(r["v_no"])).Append('\n');
            sb.Append("Date: ").Append(NepaliDate.ToBS(r["v_date"])).Append(" BS (").Append(S(r["v_date"])).Append(")\n");
            sb.Append("Fiscal year: ").Append(S(r["fy"])).Append('\n');
            sb.Append("Narration: ").Append(S(r["narration"])).Append('\n');
            int n = 0;
            // Lines are numbered as "Line n", which Diff treats as item lines in the same way as
            // bill items.
            foreach (DataRow l in db.Query(
                "SELECT vl.*, l.name FROM voucher_lines vl JOIN ledgers l ON l.id=vl.ledger_id WHERE vl.voucher_id=? ORDER BY vl.id", id).Rows)
                sb.Append("Line ").Append(++n).Append(": ").Append(S(l["name"]))
                  .Append(" | Dr ").Append(Money(l["dr"])).Append(" | Cr ").Append(Money(l["cr"]))
                  .Append(S(l["narration"]) != string.Empty ? " | " + S(l["narration"]) : string.Empty).Append('\n');
            return sb.ToString();
        }

        public static string VoucherTypeName(string t)
        {
            // Every result ends in "Voucher". Check and Baseline rely on that suffix to tell
            // vouchers from bills in the log.
            switch (t) { case "JV": return "Journal Voucher"; case "RV": return "Receipt Voucher";
                case "PV": return "Payment Voucher"; case "CV": return "Contra Voucher"; default: return "Voucher"; }
        }

        // ------------------------------------------------------------------ diff

        public static string Diff(string oldSnap, string newSnap)
        {
            // Both copies are split into label/value maps. Item and line entries are then pulled
            // out as plain value lists, so they are compared by content, not by position.
            Dictionary<string, string> o = Lines(oldSnap);
            Dictionary<string, string> n = Lines(newSnap);
            List<string> changes = new List<string>();
            List<string> oldItems = new List<string>(), newItems = new List<string>();
            foreach (KeyValuePair<string, string> kv in o) { if (IsItem(kv.Key)) oldItems.Add(kv.Value); }
            foreach (KeyValuePair<string, string> kv in n) { if (IsItem(kv.Key)) newItems.Add(kv.Value); }
            // Header fields present in the new copy are reported as newly set when absent before
            // and non-empty, or as "old -> new" when changed, with empty shown as "(blank)". For
            // example Remarks "" changed to "paid" gives "Remarks: (blank) -> paid".
            foreach (KeyValuePair<string, string> kv in n)
            {
                if (IsItem(kv.Key)) continue;
                string prev;
                if (!o.TryGetValue(kv.Key, out prev))
                { if (kv.Value != string.Empty) changes.Add(kv.Key + ": " + kv.Value); }
                else if (prev != kv.Value)
                    changes.Add(kv.Key + ": " + (prev == string.Empty ? "(blank)" : prev) + " -> " + (kv.Value == string.Empty ? "(blank)" : kv.Value));
            }
            // Header fields that disappeared, such as a Customs line that went to zero, are
            // reported with "(removed)" when they had a value.
            foreach (KeyValuePair<string, string> kv in o)
                if (!IsItem(kv.Key) && !n.ContainsKey(kv.Key) && kv.Value != string.Empty)
                    changes.Add(kv.Key + ": " + kv.Value + " -> (removed)");

            // Multiset difference: List.Remove drops one matching occurrence at a time. If old
            // items are A, B, C and new items are B, C, the result is only "Removed: A", even
            // though B and C are renumbered.
            List<string> removed = new List<string>(oldItems);
            foreach (string x in newItems) removed.Remove(x);
            List<string> added = new List<string>(newItems);
            foreach (string x in oldItems) added.Remove(x);
            foreach (string x in removed) changes.Add("Removed: " + x);
            foreach (string x in added) changes.Add("Added: " + x);
            // Changes are joined with "; ", or a fixed message is returned when nothing differs.
            return changes.Count == 0 ? "No change in values." : string.Join("; ", changes.ToArray());
        }

        /// <summary>
        /// Keys produced by the bill and voucher copies for their item and line rows.
        /// </summary>
        static bool IsItem(string key) { return key.StartsWith("Item ") || key.StartsWith("Line "); }

        static Dictionary<string, string> Lines(string snap)
        {
            Dictionary<string, string> d = new Dictionary<string, string>();
            foreach (string s in (snap ?? string.Empty).Split('\n'))
            {
                // Splits on the first ": " only, so values may themselves contain ": ". Lines
                // without it, or starting with it, are skipped, and a repeated label keeps its
                // last value.
                int i = s.IndexOf(": ");
                if (i <= 0) continue;
                string k = s.Substring(0, i);
                d[k] = s.Substring(i + 2);
            }
            return d;
        }

        /// <summary>Snapshot text built from key/value pairs (masters, ledgers, items).</summary>
        public static string Record(params object[] keyValues)
        {
            StringBuilder sb = new StringBuilder();
            // Reads arguments as key, value pairs; a trailing key without a value is ignored.
            // Record("Name","Cash","Code",5) gives "Name: Cash\nCode: 5\n".
            for (int i = 0; i + 1 < keyValues.Length; i += 2)
                sb.Append(keyValues[i]).Append(": ").Append(S(keyValues[i + 1])).Append('\n');
            return sb.ToString();
        }

        /// <summary>Snapshot of one row without its id, timestamps, password fields and the given columns.</summary>
        public static string RowSnapshot(Db db, string table, long id, params string[] skip)
        {
            if (string.IsNullOrEmpty(table)) return string.Empty;
            // The table name is joined into the SQL text, so anything except letters, digits and
            // underscore makes the method return an empty copy instead of querying.
            foreach (char ch in table)
                if (!(char.IsLetterOrDigit(ch) || ch == '_')) return string.Empty;
            DataTable t = db.Query("SELECT * FROM " + table + " WHERE id=?", id);
            if (t.Rows.Count == 0) return string.Empty;
            StringBuilder sb = new StringBuilder();
            // Columns from skip and the fixed list are hidden, compared without regard to case;
            // the rest appear in the query's column order.
            HashSet<string> hide = new HashSet<string>(skip, StringComparer.OrdinalIgnoreCase) { "id", "created_at", "updated_at", "password_hash", "salt", "last_login" };
            foreach (DataColumn c in t.Columns)
                if (!hide.Contains(c.ColumnName)) sb.Append(c.ColumnName).Append(": ").Append(S(t.Rows[0][c])).Append('\n');
            return sb.ToString();
        }

        /// <summary>Convenience: log a change to a bill right now, with its copy and seal.</summary>
        public static void Invoice(string action, long id, string details = null, string before = null)
        {
            // Builds the copy and fingerprint from the bill's current saved state, so it must be
            // called after the change has been written.
            Db db = App.Db;
            DataTable hdr = db.Query("SELECT inv_type, inv_no FROM invoices WHERE id=?", id);
            if (hdr.Rows.Count == 0) return;
            string snap = InvoiceSnapshot(db, id);
            string d = details ?? string.Empty;
            // With a before copy, the computed difference is appended to the caller's details
            // after " | ". Without one and with no details, the bill total is used, for example
            // "Total Rs 12,345.60".
            if (before != null) { string diff = Diff(before, snap); d = d == string.Empty ? diff : d + " | " + diff; }
            else if (d == string.Empty) d = "Total Rs " + SnapValue(snap, "Total");
            // The entity name comes from TypeName and the ref is the bill number; the fingerprint
            // recorded here is what Check later compares against.
            Log(Change, action, TypeName((string)hdr.Rows[0]["inv_type"]), id, (string)hdr.Rows[0]["inv_no"], d, snap, InvoiceHash(db, id));
        }

        /// <summary>Convenience: log a change to a voucher right now, with its copy and seal.</summary>
        public static void Voucher(string action, long id, string details, string before = null)
        {
            Db db = App.Db;
            DataTable hdr = db.Query("SELECT v_type, v_no FROM vouchers WHERE id=?", id);
            if (hdr.Rows.Count == 0) return;
            string snap = VoucherSnapshot(db, id);
            string d = details ?? string.Empty;
            // Unlike Invoice, a voucher logged without a before copy and without details gets
            // empty details.
            if (before != null) { string diff = Diff(before, snap); d = d == string.Empty ? diff : d + " | " + diff; }
            // The ref is type and number, such as "JV 12", matching the No field of the copy.
            Log(Change, action, VoucherTypeName((string)hdr.Rows[0]["v_type"]), id, (string)hdr.Rows[0]["v_type"] + " " + hdr.Rows[0]["v_no"], d, snap, VoucherHash(db, id));
        }

        /// <summary>Call before deleting a voucher: keeps who, when and the full copy.</summary>
        public static void VoucherDeleted(long id, string type, string no, string before)
        {
            // Logs the DELETE action with the caller's before copy as the snapshot and no
            // fingerprint. Check turns a DELETE into a marker that no fingerprint can match, so a
            // voucher that still exists after this entry is reported.
            Log(Change, "DELETE", VoucherTypeName(type), id, type + " " + no, "Deleted. Copy of the voucher is kept here.", before);
        }

        /// <summary>
        /// Returns a field's text from a copy, for example "12,345.60" for key "Total", or empty
        /// when the label is absent.
        /// </summary>
        public static string SnapValue(string snap, string key)
        {
            string v;
            return Lines(snap).TryGetValue(key, out v) ? v : string.Empty;
        }

        /// <summary>
        /// One-time, idempotent catch-up: a change log that starts empty looks as if nothing was ever
        /// done. If no active bill or voucher has ever been logged, record one baseline entry per
        /// existing document (current snapshot, marked as existing at first reference) and note it.
        /// </summary>
        public static void Baseline(Db db)
        {
            try
            {
                // A non-empty audit_started setting means the catch-up already ran, so it never
                // repeats.
                object started = db.Scalar("SELECT value FROM settings WHERE key='audit_started'");
                if (Convert.ToString(started ?? string.Empty) != string.Empty) return;
                // Bills with no fingerprinted entry under a bill entity name. The names must match
                // TypeName's outputs.
                DataTable bills = db.Query("SELECT i.id FROM invoices i WHERE NOT EXISTS (SELECT 1 FROM audit_log a WHERE a.entity_id=i.id AND a.doc_hash IS NOT NULL AND a.entity IN ('Sales Bill','Purchase Bill','Sales Return','Purchase Return')) ORDER BY i.id");
                // Vouchers use the same filter as Check: not tied to a bill, not a cancellation
                // and not an opening voucher.
                DataTable vouchers = db.Query("SELECT v.id FROM vouchers v WHERE v.invoice_id IS NULL AND v.cancel_of IS NULL AND v.is_opening=0 AND NOT EXISTS (SELECT 1 FROM audit_log a WHERE a.entity_id=v.id AND a.doc_hash IS NOT NULL AND a.entity LIKE '%Voucher') ORDER BY v.id");
                // Invoice and Voucher log through App.Db, so the given connection is installed for
                // the duration and restored in finally, even when an error occurs.
                Db saved = App.Db; App.Db = db;
                try
                {
                    // All baseline entries, the start marker and the setting are written inside
                    // one InTransaction call, with the setting last.
                    db.InTransaction(delegate {
                        foreach (DataRow r in bills.Rows) Invoice("BASELINE", (long)r[0], "Existing when the audit trail was started");
                        foreach (DataRow r in vouchers.Rows) Voucher("BASELINE", (long)r[0], "Existing when the audit trail was started");
                        // Calls Write directly so the marker uses this connection even though the
                        // session may have no user.
                        Write(db, Activity, "AUDIT START", "Company", null, string.Empty,
                            "Audit trail started (" + bills.Rows.Count + " bills and " + vouchers.Rows.Count + " vouchers recorded as they are)", null, null);
                        db.Exec("INSERT INTO settings(key,value) VALUES('audit_started',?) ON CONFLICT(key) DO UPDATE SET value=excluded.value",
                            DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture));
                    });
                }
                finally { App.Db = saved; }
            }
            catch { }
        }

        /// <summary>
        /// Verify the whole log: every row must hash correctly and chain to the previous one, and every
        /// active bill and voucher must match the copy of its last change (caught only if that one row
        /// was altered afterwards, which is how evidence would be tampered with). Returns the problems.
        /// </summary>
        public static List<string> Check(Db db)
        {
            // Problems are collected as readable sentences; an empty list means everything
            // matched.
            List<string> problems = new List<string>();
            string prev = string.Empty;
            // Rows are replayed in id order, which is the order Write chained them.
            foreach (DataRow r in db.Query("SELECT * FROM audit_log ORDER BY id").Rows)
            {
                // Recomputes the seal from the stored columns, with the same part order and
                // NULL-as-empty treatment as Write.
                string want = RowHash(prev, S(r["at"]), S(r["user_id"]), S(r["username"]), S(r["computer"]),
                    S(r["category"]), S(r["action"]), S(r["entity"]), S(r["entity_id"]), S(r["ref"]),
                    S(r["details"]), S(r["snapshot"]), S(r["doc_hash"]));
                // The stored link must equal the previous row's stored seal; a gap or change in
                // the chain shows up here.
                if (S(r["prev_hash"]) != prev)
                    problems.Add("Audit log row " + r["id"] + ": a row before it was removed or changed outside BRANOLIO.");
                // A recomputed seal that differs means some field of this row no longer matches
                // what was sealed.
                if (S(r["hash"]) != want)
                    problems.Add("Audit log row " + r["id"] + " (" + r["at"] + ", " + r["action"] + " " + r["ref"] + ") was changed outside BRANOLIO.");
                // The chain continues from the stored seal, not the recomputed one, so one altered
                // row is reported once instead of breaking every later link.
                prev = S(r["hash"]);
                // Stops once more than 50 problems are collected, to keep the report readable.
                if (problems.Count > 50) { problems.Add("... more problems (only the first 50 are listed)"); return problems; }
            }

            // Holds each document's latest fingerprint, keyed "I" or "V" plus its id. Later rows
            // overwrite earlier ones because the query runs in id order.
            Dictionary<string, string> last = new Dictionary<string, string>();
            foreach (DataRow r in db.Query("SELECT entity, entity_id, doc_hash, action FROM audit_log WHERE entity_id IS NOT NULL AND (doc_hash IS NOT NULL OR action='DELETE') ORDER BY id").Rows)
            {
                string kind = S(r["entity"]).EndsWith("Voucher") ? "V" : "I";
                // Entities ending in "Voucher" count as vouchers and all others as bills. A DELETE
                // becomes "-", which never equals a 32-character fingerprint.
                last[kind + S(r["entity_id"])] = S(r["action"]) == "DELETE" ? "-" : S(r["doc_hash"]);
            }
            // Every bill is checked, including cancelled ones.
            foreach (DataRow r in db.Query("SELECT id, inv_type, inv_no FROM invoices ORDER BY id").Rows)
            {
                string h;
                string what = TypeName((string)r["inv_type"]) + " " + r["inv_no"];
                // A bill with no fingerprinted entry was never logged; one whose current
                // fingerprint differs was changed after its last logged save.
                if (!last.TryGetValue("I" + r["id"], out h))
                    problems.Add(what + ": not in the audit log (entered outside BRANOLIO?).");
                else if (h != InvoiceHash(db, (long)r["id"]))
                    problems.Add(what + ": changed outside BRANOLIO (does not match the last saved copy in the audit log).");
                if (problems.Count > 50) { problems.Add("... more problems (only the first 50 are listed)"); return problems; }
            }
            // Same voucher filter as Baseline, so vouchers it never seeds are never demanded here.
            foreach (DataRow r in db.Query("SELECT id, v_type, v_no FROM vouchers WHERE invoice_id IS NULL AND cancel_of IS NULL AND is_opening=0 ORDER BY id").Rows)
            {
                string h;
                string what = VoucherTypeName((string)r["v_type"]) + " " + r["v_no"];
                if (!last.TryGetValue("V" + r["id"], out h))
                    problems.Add(what + ": not in the audit log (entered outside BRANOLIO?).");
                else if (h != VoucherHash(db, (long)r["id"]))
                    problems.Add(what + ": changed outside BRANOLIO (does not match the last saved copy in the audit log).");
                if (problems.Count > 50) { problems.Add("... more problems (only the first 50 are listed)"); return problems; }
            }
            return problems;
        }

        // --------------------------------------------------------------- queries

        public static DataTable List(DateTime from, DateTime to, string category, long? userId, string search)
        {
            // Column aliases become the grid headings shown to the user.
            string sql = @"SELECT id, at AS [Date & Time], username AS [User], computer AS Computer, category AS Type, action AS Action, entity AS [Record], ref AS [No / Name], details AS Details
                           FROM audit_log WHERE at >= ? AND at < ?";
            // The upper bound is the start of the day after "to", so the whole "to" day is
            // included and the range is half-open.
            List<object> ps = new List<object> { App.D(from) + " 00:00:00", App.D(to.AddDays(1)) + " 00:00:00" };
            // "All" or an empty category means no category filter.
            if (!string.IsNullOrEmpty(category) && category != "All") { sql += " AND category=?"; ps.Add(category); }
            if (userId.HasValue) { sql += " AND user_id=?"; ps.Add(userId.Value); }
            // One trimmed pattern is matched as a substring across five text columns, so the same
            // parameter is added five times.
            if (!string.IsNullOrWhiteSpace(search))
            {
                sql += " AND (ref LIKE ? OR details LIKE ? OR entity LIKE ? OR action LIKE ? OR username LIKE ?)";
                string q = "%" + search.Trim() + "%";
                ps.Add(q); ps.Add(q); ps.Add(q); ps.Add(q); ps.Add(q);
            }
            // Newest first, capped at 5000 rows.
            sql += " ORDER BY id DESC LIMIT 5000";
            return App.Db.Query(sql, ps.ToArray());
        }

        /// <summary>Full history of one document: what each user did, oldest first.</summary>
        public static DataTable History(string entityLike, long entityId)
        {
            // entityLike is used as a LIKE pattern, so callers can pass an exact entity name or a
            // pattern such as "%Voucher"; rows come oldest first by id.
            return App.Db.Query(
                "SELECT id, at AS [Date & Time], username AS [User], computer AS Computer, action AS Action, details AS Details FROM audit_log WHERE entity_id=? AND entity LIKE ? ORDER BY id",
                entityId, entityLike);
        }
    }
}

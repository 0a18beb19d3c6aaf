/*
 * Keeps the stock, backup, data-folder and dashboard logic on top of a thin native SQLite binding.
 * StockService builds one cached per-product history of cumulative movements from the products and
 * invoice tables. It answers valuations, current stock and low-stock lists from that history,
 * while the period report runs its own grouped SQL. BackupService writes verified copies through
 * App.Db.BackupTo and checks them with Validate before they count as done. Restore and a change of
 * data folder both keep the previous data within reach: restore saves a safety copy first, and a
 * folder change leaves the old folder alone.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.IO;
using System.IO.Compression;
using System.Runtime.InteropServices;
using System.Text;
using System.Drawing;
using System.Windows.Forms;
using Microsoft.Win32;

namespace Zenretra.Core {
    /// <summary>
    /// All stock figures use a weighted average cost: opening value plus net purchase value,
    /// divided by opening quantity plus net purchased quantity. When that quantity is zero or
    /// below, the product's purchase_price is used instead.
    /// </summary>
    public static class StockService {
        // ---- history per product: dated cumulative steps (computed once, reused) ----
        private class Moves {
            /// <summary>
            /// OpenVal is opening_stock times opening_rate. Active holds only when the
            /// products.active column equals 1.
            /// </summary>
            public bool Active; public double OpenQty, OpenVal, Price, Min;
            public string Name, Category;
            /// <summary>
            /// Dates, Qty, PQty and PVal are parallel lists, one entry per distinct invoice date in
            /// ascending order. Index i holds running totals through Dates[i], excluding the
            /// opening figures.
            /// </summary>
            public List<string> Dates = new List<string>();
            /// <summary>
            /// Qty nets every movement type, while PQty and PVal count only purchases and purchase
            /// returns. For movements of +10, -3 and +5 on three dates, Qty holds 10, 7, 12.
            /// </summary>
            public List<double> Qty = new List<double>(), PQty = new List<double>(), PVal = new List<double>();
        }
        /// <summary>
        /// The cache stays valid only while App.Db is the same instance and its Revision is
        /// unchanged. Either change makes the next call rebuild it.
        /// </summary>
        private static Dictionary<long, Moves> _moves;
        private static Db _movesDb;
        private static long _movesRev = -1;
        /// <summary>
        /// Builds the history with two queries: one row per product, then movements grouped by
        /// product and date. Ordering by date lets each entry add onto the previous one.
        /// </summary>
        private static Dictionary<long, Moves> AllMoves() {
            if (_moves != null && ReferenceEquals(_movesDb, App.Db) && _movesRev == App.Db.Revision) return _moves;
            var d = new Dictionary<long, Moves>();
            foreach (DataRow t in App.Db.Query("SELECT id, name, COALESCE(category,'') AS category, active, opening_stock, opening_rate, purchase_price, min_stock FROM products").Rows) {
                double os = Convert.ToDouble(t["opening_stock"]); double or = Convert.ToDouble(t["opening_rate"]);
                d[(long)t["id"]] = new Moves { Active = Convert.ToInt64(t["active"]) == 1, OpenQty = os, OpenVal = os * or, Price = Convert.ToDouble(t["purchase_price"]), Min = Convert.ToDouble(t["min_stock"]), Name = (string)t["name"], Category = (string)t["category"] };
            }
            // P and SR add to quantity, while PR and S subtract; any other type counts as zero.
            // Purchase value is taxable plus customs plus alloc_exp, plus VAT only when the
            // invoice has vat_in_cost set, and is negated for PR. Cancelled invoices are filtered
            // out in the join.
            DataTable m = App.Db.Query(
                "SELECT it.product_id AS pid, i.inv_date AS dt,\n" +
                "SUM(CASE i.inv_type WHEN 'P' THEN it.qty WHEN 'SR' THEN it.qty WHEN 'PR' THEN -it.qty WHEN 'S' THEN -it.qty ELSE 0 END) AS q,\n" +
                "SUM(CASE i.inv_type WHEN 'P' THEN it.qty WHEN 'PR' THEN -it.qty ELSE 0 END) AS pq,\n" +
                "SUM(CASE WHEN i.inv_type IN ('P','PR') THEN (CASE i.inv_type WHEN 'PR' THEN -1 ELSE 1 END) * (it.taxable + it.customs + it.alloc_exp + CASE WHEN i.vat_in_cost=1 THEN it.vat_amount ELSE 0 END) ELSE 0 END) AS pv\n" +
                "FROM invoice_items it JOIN invoices i ON i.id = it.invoice_id AND i.cancelled = 0\n" +
                "GROUP BY it.product_id, i.inv_date ORDER BY it.product_id, i.inv_date");
            foreach (DataRow t in m.Rows) {
                // Items whose product_id is missing from products are skipped, so they never
                // affect any figure.
                Moves mv; if (!d.TryGetValue((long)t["pid"], out mv)) continue;
                int n = mv.Dates.Count;
                mv.Dates.Add(Convert.ToString(t["dt"]));
                // n is the count before the Add, so each step adds onto the previous step's total;
                // the first step (n == 0) starts from zero.
                mv.Qty.Add((n > 0 ? mv.Qty[n - 1] : 0) + Convert.ToDouble(t["q"]));
                mv.PQty.Add((n > 0 ? mv.PQty[n - 1] : 0) + Convert.ToDouble(t["pq"]));
                mv.PVal.Add((n > 0 ? mv.PVal[n - 1] : 0) + Convert.ToDouble(t["pv"]));
            }
            _moves = d; _movesDb = App.Db; _movesRev = App.Db.Revision;
            return d;
        }
        /// <summary>
        /// Values every product at asOf, or at all dates when asOf is null, and counts low or
        /// negative stock at that point. Inactive products are skipped unless includeInactive is
        /// set.
        /// </summary>
        public static double TotalValue(DateTime? asOf, bool includeInactive, out int lowCount) {
            // The limit is compared as a string with the stored inv_date values. The binary search
            // is only correct when App.D produces the same sortable form as those values.
            string lim = asOf == null ? "9999-12-31" : App.D(asOf.Value);
            double total = 0; lowCount = 0;
            foreach (Moves mv in AllMoves().Values) {
                if (!includeInactive && !mv.Active) continue;
                double q = mv.OpenQty, pq = mv.OpenQty, pv = mv.OpenVal;
                int idx = mv.Dates.Count - 1;
                // When the last step is on or before the limit, idx stays on it and no search is
                // needed.
                if (idx >= 0 && string.CompareOrdinal(mv.Dates[idx], lim) > 0) {
                    // binary search the last step whose date <= lim (ISO dates sort lexically)
                    int lo = 0, hi = idx; idx = -1;
                    // This finds the last index whose date is at or before the limit. If every
                    // step falls after the limit, idx stays -1 and only the opening figures count.
                    while (lo <= hi) { int m = (lo + hi) / 2; if (string.CompareOrdinal(mv.Dates[m], lim) <= 0) { idx = m; lo = m + 1; } else hi = m - 1; }
                }
                if (idx >= 0) { q += mv.Qty[idx]; pq += mv.PQty[idx]; pv += mv.PVal[idx]; }
                // Example: opening 10 at 5 gives pv 50; buying 10 more for 70 makes pq 20 and pv
                // 120, so the rate is 6. A closing q of 15 is then valued at 90.
                double rate = pq > 0 ? pv / pq : mv.Price;
                total += App.R2(q * rate);
                // A product is counted when its quantity is negative, or when it has a positive
                // minimum and the quantity is at or below it. A minimum of zero never triggers on
                // its own.
                if (q < 0 || (mv.Min > 0 && q <= mv.Min)) lowCount++;
            }
            return total;
        }
        public static double TotalValue(DateTime? asOf, bool includeInactive) { int lc; return TotalValue(asOf, includeInactive, out lc); }

        // ---- lightweight figures for the Dashboard ----
        public static double StockNow(long productId) {
            // An unknown id gives 0. Inactive products still report their stock here.
            Moves mv; if (!AllMoves().TryGetValue(productId, out mv)) return 0;
            return mv.OpenQty + (mv.Qty.Count > 0 ? mv.Qty[mv.Qty.Count - 1] : 0);
        }
        /// <summary>
        /// Lists only active products with negative stock or stock at or below a positive minimum,
        /// using all movements to date.
        /// </summary>
        public static DataTable LowStockNow() {
            var keep = new List<Moves>();
            foreach (Moves mv in AllMoves().Values) {
                if (!mv.Active) continue;
                double q = mv.OpenQty + (mv.Qty.Count > 0 ? mv.Qty[mv.Qty.Count - 1] : 0);
                if (q < 0 || (mv.Min > 0 && q <= mv.Min)) keep.Add(mv);
            }
            // Sorts by category, then name, with ordinal comparison, so the order is
            // case-sensitive.
            keep.Sort((x, y) => { int c = string.CompareOrdinal(x.Category, y.Category); return c != 0 ? c : string.CompareOrdinal(x.Name, y.Name); });
            DataTable t = new DataTable();
            t.Columns.Add("Product"); t.Columns.Add("Stock", typeof(double)); t.Columns.Add("Min Stock", typeof(double));
            foreach (Moves mv in keep)
                t.Rows.Add(mv.Name, mv.OpenQty + (mv.Qty.Count > 0 ? mv.Qty[mv.Qty.Count - 1] : 0), mv.Min);
            return t;
        }

        /// <summary>
        /// Builds a period report per product: stock before the period, net purchases and net sales
        /// within it, closing stock, average cost and value. Null bounds mean unbounded.
        /// </summary>
        public static DataTable Report(DateTime? from, DateTime? to, string category, string search, bool includeInactive) {
            string fd = from == null ? "0000-01-01" : App.D(from.Value);
            string td = to == null ? "9999-12-31" : App.D(to.Value);
            string sql =
                "SELECT p.id, p.code AS Code, p.name AS Product, COALESCE(p.category,'') AS Category, p.unit AS Unit,\n" +
                "p.opening_stock + COALESCE(SUM(CASE WHEN i.inv_date < ? THEN (CASE WHEN i.inv_type IN ('P','SR') THEN it.qty ELSE -it.qty END) END),0) AS Opening,\n" +
                "COALESCE(SUM(CASE WHEN i.inv_type IN ('P','PR') AND i.inv_date BETWEEN ? AND ? THEN (CASE i.inv_type WHEN 'PR' THEN -it.qty ELSE it.qty END) END),0) AS Purchased,\n" +
                "COALESCE(SUM(CASE WHEN i.inv_type IN ('S','SR') AND i.inv_date BETWEEN ? AND ? THEN (CASE i.inv_type WHEN 'SR' THEN -it.qty ELSE it.qty END) END),0) AS Sold,\n" +
                "p.opening_stock * p.opening_rate + COALESCE(SUM(CASE WHEN i.inv_type IN ('P','PR') AND i.inv_date <= ? THEN (CASE i.inv_type WHEN 'PR' THEN -1 ELSE 1 END) * (it.taxable + it.customs + it.alloc_exp + CASE WHEN i.vat_in_cost=1 THEN it.vat_amount ELSE 0 END) END),0) AS cum_val,\n" +
                "p.opening_stock + COALESCE(SUM(CASE WHEN i.inv_type IN ('P','PR') AND i.inv_date <= ? THEN (CASE i.inv_type WHEN 'PR' THEN -it.qty ELSE it.qty END) END),0) AS cum_qty,\n" +
                "p.purchase_price, p.min_stock\n" +
                "FROM products p\n" +
                "LEFT JOIN invoice_items it ON it.product_id = p.id\n" +
                "LEFT JOIN invoices i ON i.id = it.invoice_id AND i.cancelled = 0\n" +
                "WHERE 1=1";
            // The order follows the placeholders: Opening takes from; Purchased and Sold each take
            // from and to; cum_val and cum_qty take to. The filter values added below come after
            // these seven.
            List<object> ps = new List<object> { fd, fd, td, fd, td, td, td };
            if (!includeInactive) sql += " AND p.active=1";
            if (!string.IsNullOrEmpty(category) && category != "All") { sql += " AND p.category=?"; ps.Add(category); }
            // The same trimmed pattern is bound twice, once for name and once for code.
            if (!string.IsNullOrWhiteSpace(search)) { sql += " AND (p.name LIKE ? OR p.code LIKE ?)"; ps.Add("%" + search.Trim() + "%"); ps.Add("%" + search.Trim() + "%"); }
            sql += " GROUP BY p.id ORDER BY Category, p.name";
            // Items of cancelled invoices still join to their product, but all invoice columns
            // come back null. Every CASE then yields null and the item adds nothing.
            DataTable raw = App.Db.Query(sql, ps.ToArray());
            DataTable t = new DataTable();
            t.Columns.Add("id", typeof(long)); t.Columns.Add("Code"); t.Columns.Add("Product"); t.Columns.Add("Category"); t.Columns.Add("Unit");
            t.Columns.Add("Opening", typeof(double)); t.Columns.Add("Purchased", typeof(double)); t.Columns.Add("Sold", typeof(double));
            t.Columns.Add("Closing", typeof(double)); t.Columns.Add("Avg Cost", typeof(double)); t.Columns.Add("Value", typeof(double));
            t.Columns.Add("Min Stock", typeof(double)); t.Columns.Add("Status");
            foreach (DataRow r in raw.Rows) {
                double open = Convert.ToDouble(r["Opening"]), pur = Convert.ToDouble(r["Purchased"]), sold = Convert.ToDouble(r["Sold"]);
                double closing = open + pur - sold;
                double cq = Convert.ToDouble(r["cum_qty"]), cv = Convert.ToDouble(r["cum_val"]);
                // Average cost covers opening stock and net purchases up to the end date, not only
                // those inside the period.
                double avg = cq > 0 ? cv / cq : Convert.ToDouble(r["purchase_price"]);
                double min = Convert.ToDouble(r["min_stock"]);
                // Negative takes precedence over Low. Low needs a positive minimum.
                string status = closing < 0 ? "Negative" : (min > 0 && closing <= min ? "Low" : "OK");
                t.Rows.Add(r["id"], r["Code"], r["Product"], r["Category"], r["Unit"], open, pur, sold, closing, App.R2(avg), App.R2(closing * avg), min, status);
            }
            return t;
        }
    }

    public static class BackupService {
        /// <summary>
        /// Local time to the second, so two backups in the same second get the same stamp.
        /// </summary>
        public static string Stamp() { return DateTime.Now.ToString("yyyyMMdd_HHmmss", CultureInfo.InvariantCulture); }

        /// <summary>Create a consistent copy of the database. Returns the file path.</summary>
        public static string Create(string folder, string tag) {
            if (string.IsNullOrWhiteSpace(folder)) folder = DataPaths.BackupDir;
            Directory.CreateDirectory(folder);
            string name = "branolio_backup_" + (string.IsNullOrEmpty(tag) ? "" : tag + "_") + Stamp() + ".db";
            // On a name clash, _2, _3 and so on are appended before .db until the path is free.
            string path = Path.Combine(folder, name); int n = 2;
            while (File.Exists(path)) path = Path.Combine(folder, Path.GetFileNameWithoutExtension(name) + "_" + (n++) + ".db");
            App.Db.BackupTo(path);
            string problem = Validate(path);
            // A copy that fails verification is deleted, ignoring any delete error, so an
            // unverified file is never returned as a backup.
            if (problem != null) { try { File.Delete(path); } catch { } throw new BizException("Backup verification failed: " + problem); }
            return path;
        }

        /// <summary>Checks a file really is a BRANOLIO database. Returns null when OK.</summary>
        public static string Validate(string path) {
            // Returns null when the file is usable, and otherwise a message. It never throws,
            // because any exception becomes its message.
            if (!File.Exists(path)) return "File not found.";
            try {
                using (FileStream x = File.OpenRead(path)) {
                    byte[] b = new byte[16];
                    // A SQLite file begins with the text "SQLite format 3" followed by a zero
                    // byte. Files shorter than 16 bytes are rejected before any open is attempted.
                    if (x.Read(b, 0, 16) < 16 || Encoding.ASCII.GetString(b, 0, 15) != "SQLite format 3") return "The file is not a SQLite database.";
                }
                using (Db d = new Db(path, false)) return Schema.Validate(d);
            } catch (Exception e) { return e.Message; }
        }

        /// <summary>
        /// Returns one row: company is null when the settings key is absent, followed by counts of
        /// invoices, products and parties.
        /// </summary>
        public static DataTable Info(string path) {
            using (Db d = new Db(path, false))
                return d.Query("SELECT (SELECT value FROM settings WHERE key='company_name') AS company, " +
                               "(SELECT COUNT(*) FROM invoices) AS invoices, (SELECT COUNT(*) FROM products) AS products, (SELECT COUNT(*) FROM parties) AS parties");
        }

        /// <summary>Restore a backup file into the current database. A safety backup of the
        /// current data is taken first.</summary>
        public static string Restore(string backupPath) {
            // Requires a writable licence and the main user before anything is touched.
            License.EnsureWritable();
            UserService.RequireMain();
            string problem = Validate(backupPath);
            if (problem != null) throw new BizException("The selected backup is not valid:\n" + problem);
            // The safety copy comes before the overwrite and goes through the same verification.
            // If it fails, the restore stops here.
            string safety = Create(DataPaths.BackupDir, "before_restore");
            using (Db src = new Db(backupPath, false)) Db.CopyDatabase(src, App.Db);
            // Schema.Create runs on the restored data before the schema check.
            Schema.Create(App.Db);
            string after = Schema.Validate(App.Db);
            if (after != null) {
                // A failed check copies the safety backup back over the current database before
                // reporting.
                using (Db back = new Db(safety, false)) Db.CopyDatabase(back, App.Db);
                throw new BizException("Restore check failed (" + after + "). The previous data has been put back.");
            }
            License.CheckCompany(App.Db);
            // This audit entry is written into the restored data, so the pre-restore trail
            // survives only in the safety file.
            Audit.Act("RESTORE", "Data restored from " + Path.GetFileName(backupPath) + ". The data before the restore was saved as " + Path.GetFileName(safety) + " (its audit trail is in that file).");
            return safety;
        }

        /// <summary>When the program version changed since the last run,
        /// take a backup so an update can be rolled back.</summary>
        public static string AutoBackupOnVersionChange() {
            // Compares the stored version with the running one. Returns the backup path, or null
            // when nothing was made.
            string previous = App.Setting("app_version", "");
            string now = AppConfig.AppVersion;
            // Same version means no work and no settings write.
            if (previous == now) return null;
            string made = null;
            // a first run or a brand-new empty database needs no safety copy
            if (previous != "" && App.Db.ScalarLong("SELECT COUNT(*) FROM invoices") + App.Db.ScalarLong("SELECT COUNT(*) FROM products") > 0)
                made = Create(DataPaths.BackupDir, "pre_update_v" + previous);
            // The setting is written only after a successful backup or a skip. If Create throws,
            // the version stays old and the backup is tried again next run.
            App.SetSetting("app_version", now);
            return made;
        }

        /// <summary>
        /// Lists *.db files newest first by last write time, with size in KB to one decimal. A
        /// missing folder gives an empty table.
        /// </summary>
        public static DataTable ListBackups(string folder) {
            DataTable t = new DataTable();
            t.Columns.Add("File"); t.Columns.Add("Created"); t.Columns.Add("Size (KB)", typeof(double)); t.Columns.Add("Path");
            if (!Directory.Exists(folder)) return t;
            FileInfo[] fs = new DirectoryInfo(folder).GetFiles("*.db");
            Array.Sort(fs, (x, y) => y.LastWriteTime.CompareTo(x.LastWriteTime));
            foreach (FileInfo f in fs) t.Rows.Add(f.Name, f.LastWriteTime.ToString("yyyy-MM-dd HH:mm:ss"), Math.Round(f.Length / 1024.0, 1), f.FullName);
            return t;
        }

        /// <summary>Point the program at another folder. If that folder already holds a
        /// valid database it is used; otherwise the current data is COPIED there if
        /// asked, and used from there on. The old folder is never deleted.</summary>
        public static string ChangeDataFolder(string newRoot, bool copyCurrentIfEmpty) {
            string problem = DataPaths.ValidateFolder(newRoot);
            if (problem != null) throw new BizException(problem);
            // Full paths are compared case-insensitively, with trailing slashes removed, so equal
            // spellings of the current folder are refused.
            string fullNew = Path.GetFullPath(newRoot).TrimEnd('\\', '/');
            if (string.Equals(fullNew, Path.GetFullPath(DataPaths.Root).TrimEnd('\\', '/'), StringComparison.OrdinalIgnoreCase))
                throw new BizException("This is already the current data folder.");
            DataPaths.EnsureFolders(newRoot);
            string dbPath = DataPaths.DbFileFor(newRoot);
            string how;
            // An existing database is only validated, never overwritten. An invalid one stops the
            // switch with nothing changed.
            if (File.Exists(dbPath)) {
                string check = Validate(dbPath);
                if (check != null) throw new BizException("A database already exists in that folder but it is not valid:\n" + check + "\nIt was NOT changed.");
                how = "Switched to the existing database in " + newRoot + ".";
            } else {
                if (!copyCurrentIfEmpty) throw new BizException("No database found in that folder.");
                // The copy is verified before the program points at it.
                App.Db.BackupTo(dbPath);
                string check = Validate(dbPath);
                if (check != null) throw new BizException("Copy verification failed: " + check);
                how = "Current data copied to " + newRoot + ". The old folder was left untouched.";
            }
            string oldRoot = DataPaths.Root;
            // If opening the new folder fails, the old folder is reopened and the error rethrown.
            try { App.Open(newRoot); }   // reopen against the chosen folder
            catch { App.Open(oldRoot); throw; }
            // Runs only after the new folder has opened successfully.
            CompanyService.ReplaceFolder(oldRoot, newRoot);
            return how;
        }
    }

    public static class DashboardService {
        // Net sales / purchases for a year (returns deduct automatically).
        public static double Total(string type, long fyId) {
            // The second and third parameters are type and type + "R". For "S", sales add their
            // grand_total and "SR" returns subtract it, so sales of 1000 with returns of 150 give
            // 850.
            return App.Db.ScalarDouble("SELECT COALESCE(SUM(CASE WHEN inv_type=? THEN grand_total ELSE -grand_total END),0) FROM invoices WHERE inv_type IN (?,?) AND fy_id=? AND cancelled=0", type, type, type + "R", fyId);
        }
    }

    /// <summary>
    /// P/Invoke declarations for the SQLite C API. Strings go in as NUL-terminated UTF-8 byte
    /// arrays and come back as raw pointers read with FromUtf8.
    /// </summary>
    static class Native {
        #region library loading and raw API

        const string Lib = "sqlite3";
        static bool _loaded;

        /// <summary>
        /// SQLite result codes, column type codes and open flags, as defined by the SQLite C API.
        /// </summary>
        public const int OK = 0, ROW = 100, DONE = 101;
        public const int INTEGER = 1, FLOAT = 2, TEXT = 3, BLOB = 4, NULL = 5;
        public const int OPEN_READWRITE = 0x2, OPEN_CREATE = 0x4, OPEN_FULLMUTEX = 0x10000;

        [DllImport("kernel32", CharSet = CharSet.Unicode, SetLastError = true)]
        static extern IntPtr LoadLibrary(string path);

        [DllImport(Lib, CallingConvention = CallingConvention.Cdecl)]
        public static extern int sqlite3_open_v2(byte[] filename, out IntPtr db, int flags, IntPtr vfs);
        [DllImport(Lib, CallingConvention = CallingConvention.Cdecl)]
        public static extern int sqlite3_close_v2(IntPtr db);
        [DllImport(Lib, CallingConvention = CallingConvention.Cdecl)]
        public static extern int sqlite3_prepare_v2(IntPtr db, byte[] sql, int nByte, out IntPtr stmt, IntPtr tail);
        [DllImport(Lib, CallingConvention = CallingConvention.Cdecl)]
        public static extern int sqlite3_step(IntPtr stmt);
        [DllImport(Lib, CallingConvention = CallingConvention.Cdecl)]
        public static extern int sqlite3_finalize(IntPtr stmt);
        [DllImport(Lib, CallingConvention = CallingConvention.Cdecl)]
        public static extern int sqlite3_bind_null(IntPtr stmt, int i);
        [DllImport(Lib, CallingConvention = CallingConvention.Cdecl)]
        public static extern int sqlite3_bind_int64(IntPtr stmt, int i, long v);
        [DllImport(Lib, CallingConvention = CallingConvention.Cdecl)]
        public static extern int sqlite3_bind_double(IntPtr stmt, int i, double v);
        [DllImport(Lib, CallingConvention = CallingConvention.Cdecl)]
        public static extern int sqlite3_bind_text(IntPtr stmt, int i, byte[] v, int n, IntPtr destructor);
        [DllImport(Lib, CallingConvention = CallingConvention.Cdecl)]
        public static extern int sqlite3_column_count(IntPtr stmt);
        [DllImport(Lib, CallingConvention = CallingConvention.Cdecl)]
        public static extern IntPtr sqlite3_column_name(IntPtr stmt, int i);
        [DllImport(Lib, CallingConvention = CallingConvention.Cdecl)]
        public static extern int sqlite3_column_type(IntPtr stmt, int i);
        [DllImport(Lib, CallingConvention = CallingConvention.Cdecl)]
        public static extern long sqlite3_column_int64(IntPtr stmt, int i);
        [DllImport(Lib, CallingConvention = CallingConvention.Cdecl)]
        public static extern double sqlite3_column_double(IntPtr stmt, int i);
        [DllImport(Lib, CallingConvention = CallingConvention.Cdecl)]
        public static extern IntPtr sqlite3_column_text(IntPtr stmt, int i);
        [DllImport(Lib, CallingConvention = CallingConvention.Cdecl)]
        public static extern int sqlite3_column_bytes(IntPtr stmt, int i);
        [DllImport(Lib, CallingConvention = CallingConvention.Cdecl)]
        public static extern IntPtr sqlite3_errmsg(IntPtr db);
        [DllImport(Lib, CallingConvention = CallingConvention.Cdecl)]
        public static extern long sqlite3_last_insert_rowid(IntPtr db);
        [DllImport(Lib, CallingConvention = CallingConvention.Cdecl)]
        public static extern int sqlite3_busy_timeout(IntPtr db, int ms);
        [DllImport(Lib, CallingConvention = CallingConvention.Cdecl)]
        public static extern IntPtr sqlite3_backup_init(IntPtr dest, byte[] destName, IntPtr src, byte[] srcName);
        [DllImport(Lib, CallingConvention = CallingConvention.Cdecl)]
        public static extern int sqlite3_backup_step(IntPtr b, int pages);
        [DllImport(Lib, CallingConvention = CallingConvention.Cdecl)]
        public static extern int sqlite3_backup_finish(IntPtr b);

        /// <summary>Preloads the native SQLite DLL matching the process bitness from the
        /// x64 or x86 folder beside the program, when it is there.</summary>
        public static void LoadNative() {
            // Runs at most once per process. The flag is set before the attempt, so a failed load
            // is not retried.
            if (_loaded) return;
            _loaded = true;
            // Preloading is done only on Windows NT platforms.
            if (System.Environment.OSVersion.Platform != PlatformID.Win32NT) return;
            try {
                // An 8-byte IntPtr means a 64-bit process, so the DLL is taken from the x64
                // folder, and otherwise from x86.
                string dir = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, IntPtr.Size == 8 ? "x64" : "x86");
                string target = Path.Combine(dir, "sqlite3.dll");
                // Once the DLL is loaded by full path, later calls to imports named "sqlite3" use
                // that loaded module. A missing file is skipped silently.
                if (File.Exists(target)) LoadLibrary(target);
            } catch { /* the loader will report the missing library on first use */ }
        }
        #endregion

        #region small helpers

        /// <summary>
        /// SQLITE_TRANSIENT: SQLite copies bound text before the bind call returns, so the managed
        /// array may move or be freed afterwards.
        /// </summary>
        public static readonly IntPtr TRANSIENT = new IntPtr(-1);

        /// <summary>
        /// Null is treated as an empty string. A zero byte is appended because the open and backup
        /// calls expect C strings.
        /// </summary>
        public static byte[] Utf8(string s) { byte[] b = Encoding.UTF8.GetBytes(s ?? ""); byte[] z = new byte[b.Length + 1]; Buffer.BlockCopy(b, 0, z, 0, b.Length); return z; }
        /// <summary>
        /// A zero pointer gives null. A negative length reads up to the terminating zero byte;
        /// otherwise exactly len bytes are decoded, as reported by sqlite3_column_bytes.
        /// </summary>
        public static string FromUtf8(IntPtr p, int len) {
            if (p == IntPtr.Zero) return null;
            if (len < 0) { len = 0; while (Marshal.ReadByte(p, len) != 0) len++; }
            byte[] b = new byte[len];
            Marshal.Copy(p, b, 0, len);
            return Encoding.UTF8.GetString(b);
        }
        #endregion
    }

    /// <summary>
    /// Carries only a message. It adds no error code.
    /// </summary>
    public class DbException : Exception {
        public DbException(string msg) : base(msg) { }
    }

}

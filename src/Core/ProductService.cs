/*
 * Reads and maintains product rows, with stock always worked out live rather than stored. Stock is
 * the opening stock plus every invoice line for the product, signed by invoice type, and ignores
 * cancelled invoices. List, Lookup and CurrentStock all share the same stock expression, so their
 * figures agree. Batches rebuilds per-batch balances from the same movements, and ExpiryList
 * builds on Batches. Save, SetActive and SetExtra check the license and permissions before
 * writing, and write an audit entry after.
 */
using System;
using System.Collections.Generic;
using System.Data;

namespace Zenretra.Core
{
    public static class ProductService
    {
        /// <summary>
        /// Per-line sign for stock: a cancelled invoice counts 0, purchases (P) and sales returns
        /// (SR) add, and every other type (S, PR or any other code) subtracts.
        /// </summary>
        public const string QtySign = "(CASE WHEN i.cancelled=1 THEN 0 " +
            "WHEN i.inv_type IN ('P','SR') THEN 1 ELSE -1 END)";
        /// <summary>
        /// Opening stock plus the signed quantity of every invoice line; COALESCE turns "no lines"
        /// (a NULL sum) into 0, so a product with no movements shows just its opening stock.
        /// </summary>
        public const string StockExpr =
            "(p.opening_stock + COALESCE((" +
            "SELECT SUM(" + QtySign + " * it.qty) FROM invoice_items it " +
            "JOIN invoices i ON i.id=it.invoice_id WHERE it.product_id=p.id),0))";

        public static DataTable List(string search, string category, bool includeInactive)
        {
            // "WHERE 1=1" lets each optional filter below be appended uniformly as " AND ...".
            string sql =
                "SELECT p.id, p.code AS Code, p.name AS Product, p.category AS Category, " +
                "p.unit AS Unit, p.purchase_price AS [Purchase Price], p.sales_price AS [Sales Price], " +
                "p.vat_rate AS [VAT %], p.opening_stock AS [Opening Stock], p.min_stock AS [Min Stock], " +
                StockExpr + " AS [Current Stock], " +
                "CASE p.active WHEN 1 THEN 'Active' ELSE 'Inactive' END AS Status " +
                "FROM products p WHERE 1=1";
            // Arguments are added in the same order as the ? placeholders they fill.
            var args = new List<object>();
            if (!includeInactive) sql += " AND p.active=1";
            // A null or empty category, or "All", means no category filter.
            if (!string.IsNullOrEmpty(category) && category != "All")
            {
                sql += " AND p.category=?";
                args.Add(category);
            }
            if (!string.IsNullOrWhiteSpace(search))
            {
                // The search is a substring match on name or code: " tea " becomes "%tea%", added
                // once for each placeholder.
                sql += " AND (p.name LIKE ? OR p.code LIKE ?)";
                string t = "%" + search.Trim() + "%";
                args.Add(t);
                args.Add(t);
            }
            sql += " ORDER BY p.name";
            return App.Db.Query(sql, args.ToArray());
        }

        /// <summary>
        /// Distinct non-empty categories in alphabetical order; NULL and empty-string categories
        /// are left out.
        /// </summary>
        public static List<string> Categories()
        {
            var list = new List<string>();
            foreach (DataRow r in App.Db.Query(
                "SELECT DISTINCT category FROM products WHERE category IS NOT NULL AND category<>'' ORDER BY category").Rows)
                list.Add((string)r[0]);
            return list;
        }

        /// <summary>
        /// Active products only, for pickers; display is "code - name".
        /// </summary>
        public static DataTable Lookup()
        {
            string sql =
                "SELECT p.id, p.code, p.name, p.unit, p.purchase_price, p.sales_price, p.vat_rate, " +
                StockExpr + " AS stock, p.code || ' - ' || p.name AS display " +
                "FROM products p WHERE p.active=1 ORDER BY p.name";
            return App.Db.Query(sql);
        }

        public static DataRow Get(long id)
        {
            DataTable t = App.Db.Query("SELECT * FROM products WHERE id=?", id);
            // Null when no product has this id.
            return t.Rows.Count == 0 ? null : t.Rows[0];
        }

        public static DataTable Batches(long productId)
        {
            // Opening stock becomes an "OPENING" batch dated '0000-00-00', so it sorts first.
            // Lines without a batch number fall into "(none)". Only purchases count as In. Sales
            // and purchase returns count as Out, and a sales return counts as negative Out.
            // Non-purchase lines get date '9999-99-99', so MIN picks the first purchase date. Cost
            // per purchase line is (taxable + customs + allocated expense, plus VAT when
            // vat_in_cost) / qty, and the batch keeps the highest.
            DataTable raw = App.Db.Query(
                "SELECT batch AS Batch, SUM(qin) AS [In], SUM(qout) AS [Out], " +
                "SUM(qin) - SUM(qout) AS Balance, MAX(sp) AS SP, MAX(cost) AS Cost, MIN(d) AS First " +
                "FROM (SELECT 'OPENING' AS batch, p.opening_stock AS qin, 0 AS qout, p.sales_price AS sp, " +
                "'0000-00-00' AS d, p.opening_rate AS cost FROM products p WHERE p.id=? AND p.opening_stock<>0 " +
                "UNION ALL " +
                "SELECT COALESCE(NULLIF(it.batch_no,''),'(none)'), CASE i.inv_type WHEN 'P' THEN it.qty ELSE 0 END, " +
                "CASE i.inv_type WHEN 'S' THEN it.qty WHEN 'PR' THEN it.qty WHEN 'SR' THEN -it.qty ELSE 0 END, " +
                "CASE i.inv_type WHEN 'P' THEN it.sp ELSE 0 END, CASE i.inv_type WHEN 'P' THEN i.inv_date ELSE '9999-99-99' END, " +
                "CASE i.inv_type WHEN 'P' THEN (it.taxable + it.customs + it.alloc_exp + CASE WHEN i.vat_in_cost=1 THEN it.vat_amount ELSE 0 END) / it.qty ELSE 0 END " +
                "FROM invoice_items it JOIN invoices i ON i.id=it.invoice_id WHERE it.product_id=? AND i.cancelled=0) " +
                "GROUP BY batch ORDER BY First, batch", productId, productId);
            // The result is copied into a table with typed double columns, so the balance
            // adjustment below can cast directly; a NULL SP or Cost becomes 0.
            DataTable t = new DataTable();
            t.Columns.Add("Batch");
            t.Columns.Add("In", typeof(double));
            t.Columns.Add("Out", typeof(double));
            t.Columns.Add("Balance", typeof(double));
            t.Columns.Add("SP", typeof(double));
            t.Columns.Add("Cost", typeof(double));
            t.Columns.Add("First");
            DataRow noneRow = null;
            foreach (DataRow r in raw.Rows)
            {
                double qin = Convert.ToDouble(r["In"]), qout = Convert.ToDouble(r["Out"]);
                DataRow nr = t.Rows.Add(r["Batch"], qin, qout, qin - qout,
                    r["SP"] is DBNull ? 0.0 : Convert.ToDouble(r["SP"]), r["Cost"] is DBNull ? 0.0 : Convert.ToDouble(r["Cost"]), r["First"]);
                if ((string)r["Batch"] == "(none)") noneRow = nr;
            }
            // Movements without a batch overdraw "(none)"; spread that shortfall over the batches that still hold stock, oldest first.
            if (noneRow != null && (double)noneRow["Balance"] < 0)
            {
                // Example: "(none)" has In 0 and Out 5, and batches A (balance 3) and B (balance
                // 4) follow in date order. A drops to 0 and B to 2, uncovered reaches 0, and
                // "(none)" is removed because its In is 0.
                double uncovered = -(double)noneRow["Balance"];
                // Zero "(none)" first; the rows walked next are in the query's First-then-batch
                // order, so OPENING is drawn before any purchase batch.
                noneRow["Out"] = noneRow["In"];
                noneRow["Balance"] = 0.0;
                foreach (DataRow r in t.Rows)
                {
                    if (r == noneRow || uncovered <= 0) continue;
                    double bal = (double)r["Balance"];
                    if (bal <= 0) continue;
                    double take = Math.Min(bal, uncovered);
                    r["Out"] = (double)r["Out"] + take;
                    r["Balance"] = bal - take;
                    uncovered -= take;
                }
                // Whatever the other batches could not cover goes back onto "(none)" as a negative
                // balance; the tiny threshold ignores rounding leftovers.
                if (uncovered > 0.000000001)
                {
                    noneRow["Out"] = (double)noneRow["Out"] + uncovered;
                    noneRow["Balance"] = -uncovered;
                }
                else if ((double)noneRow["In"] == 0) t.Rows.Remove(noneRow);
            }
            return t;
        }

        public static DataTable ExpiryList()
        {
            // One row per batch that still holds stock and has a recorded expiry date, across all
            // products.
            DataTable expiry = new DataTable();
            expiry.Columns.Add("pid", typeof(long));
            expiry.Columns.Add("Code"); expiry.Columns.Add("Product"); expiry.Columns.Add("Unit");
            expiry.Columns.Add("Batch"); expiry.Columns.Add("Expiry", typeof(DateTime)); expiry.Columns.Add("Balance", typeof(double));
            // Only products with at least one non-cancelled purchase line carrying an expiry date
            // are visited.
            foreach (DataRow p in App.Db.Query(
                "SELECT DISTINCT p.id, p.code, p.name, p.unit FROM products p JOIN invoice_items it ON it.product_id=p.id " +
                "JOIN invoices i ON i.id=it.invoice_id WHERE i.inv_type='P' AND i.cancelled=0 " +
                "AND it.expiry_date IS NOT NULL AND it.expiry_date<>''").Rows)
            {
                long pid = (long)p["id"];
                // One expiry per batch — use the earliest recorded expiry for that batch.
                var expiryByBatch = new Dictionary<string, DateTime>();
                // Batch keys use the same "(none)" label as Batches, so the lookup below matches
                // its rows.
                foreach (DataRow e in App.Db.Query(
                    "SELECT COALESCE(NULLIF(it.batch_no,''),'(none)') AS b, MIN(it.expiry_date) AS e FROM invoice_items it JOIN invoices i ON i.id=it.invoice_id " +
                    "WHERE i.inv_type='P' AND i.cancelled=0 AND it.product_id=? AND it.expiry_date IS NOT NULL AND it.expiry_date<>'' GROUP BY b", pid).Rows)
                    expiryByBatch[(string)e["b"]] = App.ParseDate(e["e"]);
                // Balances come from Batches, after its redistribution, so a batch emptied by
                // unbatched sales does not appear.
                foreach (DataRow b in Batches(pid).Rows)
                {
                    DateTime exp;
                    double bal = Convert.ToDouble(b["Balance"]);
                    if (bal > 0.000000001 && expiryByBatch.TryGetValue((string)b["Batch"], out exp))
                        expiry.Rows.Add(pid, p["code"], p["name"], p["unit"], b["Batch"], exp, bal);
                }
            }
            // Soonest expiry first, ties by product name; ToTable materialises that sort order.
            expiry.DefaultView.Sort = "Expiry, Product";
            return expiry.DefaultView.ToTable();
        }

        public static double CurrentStock(long productId)
        {
            // Uses the same expression as the Current Stock column of List.
            return App.Db.ScalarDouble(
                "SELECT " + StockExpr + " FROM products p WHERE p.id=?", productId);
        }

        public static long Save(long id, string code, string name, string category, string unit,
            double pp, double sp, double vat, double opening, double min)
        {
            // Order matters: license, then permission, then the per-record edit check, all before
            // the row is read or written.
            License.EnsureWritable();
            Perm.Require("masters", "add or change products");
            if (id > 0) Perm.CheckMasterEdit("Product", id, "product");
            // The snapshot must be taken before SaveInner so the audit diff shows old against new.
            // A new product has no snapshot and is logged as "New product".
            string before = id > 0 ? Audit.RowSnapshot(App.Db, "products", id) : null;
            // If validation throws here, no audit entry is written.
            long r = SaveInner(id, code, name, category, unit, pp, sp, vat, opening, min);
            // Uses r, the id SaveInner returns, so an added product is read back too.
            string after = Audit.RowSnapshot(App.Db, "products", r);
            Audit.Log("Change", id > 0 ? "EDIT" : "ADD", "Product", r, (code ?? "").Trim() + " - " + (name ?? "").Trim(),
                before == null ? "New product" : Audit.Diff(before, after), after);
            return r;
        }

        static long SaveInner(long id, string code, string name, string category, string unit,
            double pp, double sp, double vat, double opening, double min)
        {
            if (string.IsNullOrWhiteSpace(code)) throw new BizException("Product code is required.");
            if (string.IsNullOrWhiteSpace(name)) throw new BizException("Product name is required.");
            // VAT is checked separately, since it must also stay at or below 100.
            if (pp < 0 || sp < 0 || opening < 0 || min < 0) throw new BizException("Prices and quantities cannot be negative.");
            if (vat < 0 || vat > 100) throw new BizException("VAT % must be between 0 and 100.");
            // Code uniqueness compares the trimmed code with every other row; a new product passes
            // id 0, so all existing rows are compared.
            object dup = App.Db.Scalar("SELECT name FROM products WHERE code=? AND id<>?", code.Trim(), id);
            if (dup != null) throw new BizException("Product code '" + code.Trim() + "' is already used by '" + dup + "'.");
            // When the opening is final, only a change to opening stock of 0.0005 or more reaches
            // EnsureNotFinal. For a new product the old value counts as 0, so any non-zero opening
            // stock reaches it.
            if (OpeningService.IsFinal && Math.Abs((id > 0 ? App.Db.ScalarDouble("SELECT opening_stock FROM products WHERE id=?", id) : 0) - opening) >= 0.0005)
                OpeningService.EnsureNotFinal();
            if (id > 0)
            {
                // opening_rate takes the purchase price only while it is still 0, so a set opening
                // rate survives later price changes. Code and name are trimmed; category and unit
                // are stored as given.
                App.Db.Exec("UPDATE products SET code=?,name=?,category=?,unit=?,purchase_price=?,sales_price=?," +
                    "vat_rate=?,opening_stock=?,min_stock=?," +
                    "opening_rate=CASE WHEN opening_rate=0 THEN ? ELSE opening_rate END WHERE id=?",
                    code.Trim(), name.Trim(), category, unit, pp, sp, vat, opening, min, pp, id);
                return id;
            }
            // A new product seeds opening_rate with its purchase price.
            return App.Db.Insert(
                "INSERT INTO products(code,name,category,unit,purchase_price,sales_price,vat_rate,opening_stock,min_stock,opening_rate) VALUES(?,?,?,?,?,?,?,?,?,?)",
                code.Trim(), name.Trim(), category, unit, pp, sp, vat, opening, min, pp);
        }

        public static void SetActive(long id, bool active)
        {
            License.EnsureWritable();
            Perm.Require("masters", "change products");
            Perm.CheckMasterEdit("Product", id, "product");
            // The change is written before the audit label is read.
            App.Db.Exec("UPDATE products SET active=? WHERE id=?", active ? 1 : 0, id);
            Audit.Log("Change", active ? "ACTIVATE" : "DEACTIVATE", "Product", id,
                Convert.ToString(App.Db.Scalar("SELECT code || ' - ' || name FROM products WHERE id=?", id)),
                active ? "Made active" : "Made inactive");
        }

        /// <summary>
        /// Permission is checked only when the HS code or expiry flag actually changes; saving the
        /// same values needs no master rights.
        /// </summary>
        public static void SetExtra(long id, string hsCode, bool hasExpiry)
        {
            License.EnsureWritable();
            // A null HS code is stored as an empty string, trimmed, with at most 20 characters.
            string h = (hsCode ?? "").Trim();
            if (h.Length > 20) throw new BizException("HS code is too long (max 20 characters).");
            DataTable old = App.Db.Query("SELECT hs_code, has_expiry FROM products WHERE id=?", id);
            if (old.Rows.Count > 0 && (Convert.ToString(old.Rows[0]["hs_code"]) != h ||
                Convert.ToInt64(old.Rows[0]["has_expiry"]) == 1 != hasExpiry))
            { Perm.Require("masters", "change products"); Perm.CheckMasterEdit("Product", id, "product"); }
            // Read before the update, so info holds the old values for the audit text. If no row
            // has this id, nothing is logged.
            DataTable info = App.Db.Query("SELECT hs_code, has_expiry, code || ' - ' || name AS n FROM products WHERE id=?", id);
            App.Db.Exec("UPDATE products SET hs_code=?, has_expiry=? WHERE id=?",
                h, hasExpiry ? 1 : 0, id);
            if (info.Rows.Count > 0 && (Convert.ToString(info.Rows[0]["hs_code"]) != h ||
                Convert.ToInt64(info.Rows[0]["has_expiry"]) == 1 != hasExpiry))
                Audit.Log("Change", "EDIT", "Product", id, (string)info.Rows[0]["n"],
                    "HS code: " + info.Rows[0]["hs_code"] + " -> " + h + "; has expiry: " +
                    (Convert.ToInt64(info.Rows[0]["has_expiry"]) == 1 ? "Yes" : "No") + " -> " + (hasExpiry ? "Yes" : "No"));
        }
    }
}

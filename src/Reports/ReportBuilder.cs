/*
 * Turns query results and invoice objects into ReportData layouts. Each public method fills in the
 * title, info lines, columns and rows, then a footer note. The layouts are the sales or purchase
 * register, stock, batch stock, product ledger, re-order list, expiry list and the printable bill.
 * Rows carry a kind (normal, heading, subtotal, total or alert), and most are tagged with the id
 * of their source record. The register groups rows by BS month and fills in goods details from a
 * lookup done once per 500 invoices. The bill reads the saved party details, picks its optional
 * columns from its lines and ends with the total written in rupee words. Everything is static, and
 * the only shared state is the read-only word tables at the end.
 */
using System;
using System.Collections.Generic;
using System.Data;
using Zenretra.Core;

namespace Zenretra.Reports
{
    /// <summary>
    /// Stateless builders. Callers pass in data tables or an invoice and get back a ReportData
    /// ready to print or export, and nothing is cached between calls.
    /// </summary>
    public static class ReportBuilder
    {
        /// <summary>
        /// Builds the register from one row per invoice. Columns 0 to 6 describe the bill and its
        /// goods, and the last nAmt columns hold amounts. Month subtotals are inserted whenever the
        /// year-month of the BS date changes, so rows must arrive in date order. A type of "S"
        /// gives the sales layout, and any other value gives the purchase layout.
        /// </summary>
        public static ReportData Register(string type, DataTable reg, string fyText, params string[] filters)
        {
            bool sales = type == "S";
            // Adds the four extra amount columns when VAT is on now or a VAT start date is set.
            // Otherwise only the bill total is shown.
            bool vatColumns = App.VatNow || App.VatFrom.HasValue;
            // ExcelTitle and the second heading passed through Xl on each column are the
            // local-language captions, kept apart from the English ones.
            var d = new ReportData { Title = sales ? "Sales Book (Bikri Khata)" : "Purchase Book (Kharid Khata)",
                FiscalYear = fyText, Landscape = true,
                ExcelTitle = sales ? "बिक्री खाता (Sales Book)" : "खरिद खाता (Purchase Book)" };
            // Empty or null filter strings are skipped, so callers can pass optional filters
            // without checking them first.
            foreach (var f in filters) if (!string.IsNullOrEmpty(f)) d.InfoLines.Add(f);
            d.Columns.Add(new ReportColumn("Miti (BS)", 0.9f, ColKind.Text).Xl("मिति"));
            d.Columns.Add(new ReportColumn("Bill No.", 0.9f, ColKind.Text).Xl(sales ? "बीजक नं." : "बीजक नं. / प्रज्ञापनपत्र नं."));
            d.Columns.Add(new ReportColumn(sales ? "Buyer's Name" : "Supplier's Name", 1.9f, ColKind.Text).Xl(sales ? "खरिदकर्ताको नाम" : "बिक्रेताको नाम"));
            d.Columns.Add(new ReportColumn(sales ? "Buyer's PAN" : "Supplier's PAN", 0.9f, ColKind.Text).Xl(sales ? "खरिदकर्ताको स्थायी लेखा नम्बर" : "बिक्रेताको स्थायी लेखा नम्बर"));
            d.Columns.Add(new ReportColumn("Goods / Service", 1.7f, ColKind.Text).Xl("वस्तु वा सेवाको नाम"));
            d.Columns.Add(new ReportColumn("Qty", 0.6f, ColKind.Qty).Xl("वस्तु वा सेवाको परिमाण"));
            d.Columns.Add(new ReportColumn("Unit", 0.5f, ColKind.Text).Xl("वस्तु वा सेवाको एकाइ"));
            d.Columns.Add(new ReportColumn(sales ? "Total Sales" : "Total Purchase", 1.1f, ColKind.Number).Xl(sales ? "जम्मा बिक्री / निकासी (रु)" : "जम्मा खरिद मूल्य (रु)"));
            if (vatColumns)
            {
                d.Columns.Add(new ReportColumn("Non-taxable", 1.0f, ColKind.Number).Xl(sales ? "स्थानीय कर छुटको बिक्री मूल्य (रु)" : "कर छुट हुने वस्तु वा सेवाको खरिद मूल्य (रु)"));
                d.Columns.Add(new ReportColumn(sales ? "Export" : "Import", 0.8f, ColKind.Number).Xl(sales ? "निकासी गरेको वस्तु वा सेवाको मूल्य (रु)" : "पैठारी मूल्य (रु)"));
                d.Columns.Add(new ReportColumn("Taxable Amt", 1.1f, ColKind.Number).Xl(sales ? "करयोग्य बिक्री मूल्य (रु)" : "करयोग्य खरिद मूल्य (रु)"));
                d.Columns.Add(new ReportColumn(sales ? "VAT (Tax)" : "VAT (Input Tax)", 1.0f, ColKind.Number).Xl("कर (रु)"));
            }
            // Must equal the number of amount columns added above (Total plus four VAT columns, or
            // Total alone). Both the amt array and the total rows are placed using this count.
            int nAmt = vatColumns ? 5 : 1;
            int ncols = d.Columns.Count;

            // Looked up once for all invoices so each row can be filled without a query of its
            // own. Invoices missing from the result get three empty strings below.
            var goods = GoodsSummary(reg);     // id → [name, qty, unit]
            var tot = new double[nAmt];
            var sub = new double[nAmt];
            string curMonth = null;
            // monthsSeen counts month changes. It stays 0 when every row falls in one month, and
            // then no closing month subtotal is added.
            int monthCount = 0, monthsSeen = 0;
            int cancelled = 0, returns = 0;
            foreach (DataRow r in reg.Rows)
            {
                string bs = NepaliDate.ToBS(r["Date"]);
                // The first seven characters of the BS date form the year-month key, for example
                // "2081-01". Shorter strings fall into an empty key, and MonthName shows that key
                // as it stands.
                string ym = bs.Length >= 7 ? bs.Substring(0, 7) : string.Empty;
                // A change of key closes the previous month. Its subtotal row goes in before the
                // current row, and the running sub array and row count start again.
                if (curMonth != null && ym != curMonth)
                {
                    AddSub(d, "Total " + MonthName(curMonth) + " (" + monthCount + ")", sub, ncols);
                    sub = new double[nAmt]; monthCount = 0; monthsSeen++;
                }
                curMonth = ym; monthCount++;
                // Cancelled rows are still counted in the month count and still added to the
                // totals, using whatever amounts are stored for them. Only the party name and PAN
                // are blanked.
                bool cancelledRow = (string)r["Kind"] == "Cancelled";
                if (cancelledRow) cancelled++;
                double grandTotal = Convert.ToDouble(r["Grand Total"]), exempt = Convert.ToDouble(r["Exempt"]), vTax = Convert.ToDouble(r["VatTaxable"]), vat = Convert.ToDouble(r["VAT"]);
                // Rows flagged Imp = 1 put the rounded sum of exempt and taxable value in the
                // Export or Import column. All other rows put 0 there.
                double exp = Convert.ToInt64(r["Imp"]) == 1 ? App.R2(exempt + vTax) : 0;   // imports are outside Nepal (Zero rated)
                // Order must match the columns: Total, Non-taxable, Export/Import, Taxable, VAT.
                double[] amt = vatColumns ? new[] { grandTotal, exempt, exp, vTax, vat } : new[] { grandTotal };
                // Returns are detected only when the table has an IType column. Rows marked SR or
                // PR get their party text suffixed with the return kind and the referenced bill
                // number.
                bool ret = reg.Columns.Contains("IType") &&
                    ((string)r["IType"] == "SR" || (string)r["IType"] == "PR");
                if (ret) returns++;
                string party = cancelledRow ? "*** CANCELLED ***"
                    : ret ? (string)r["Party"] + "  [" + ((string)r["IType"] == "SR" ? "Sales return" : "Purchase return") + " of " + r["RefNo"] + "]"
                    : (string)r["Party"];
                string[] gs;
                // TryGetValue leaves gs null for an unknown id. The next line swaps in three empty
                // strings so the goods cells never fail.
                goods.TryGetValue(Convert.ToInt64(r["id"]), out gs);
                gs = gs ?? new[] { string.Empty, string.Empty, string.Empty };
                // Miti first (left-most column), followed by the remaining register columns.
                var cells = new List<object> { bs, r["Invoice No"],
                    party,
                    cancelledRow ? string.Empty : r["PAN/VAT"],
                    gs[0],
                    gs[1] == string.Empty ? string.Empty : (object)(ret ? -double.Parse(gs[1], System.Globalization.CultureInfo.InvariantCulture)
                        : double.Parse(gs[1], System.Globalization.CultureInfo.InvariantCulture)), gs[2] };
                // Amounts are appended after the seven fixed cells, so on a VAT-style register
                // they land in columns 7 to 11.
                foreach (var a in amt) cells.Add(a);
                d.Rows.Add(new ReportRow(RowKind.Normal, cells.ToArray()).WithTag(r["id"]));
                // Each amount goes into both the grand total and the current month subtotal, at
                // the same index as in amt.
                for (int i = 0; i < nAmt; i++) { tot[i] += amt[i]; sub[i] += amt[i]; }
            }
            // A register covering a single month gets no month subtotal, because the grand total
            // would repeat it.
            if (curMonth != null && monthsSeen > 0)
                AddSub(d, "Total " + MonthName(curMonth) + " (" + monthCount + ")", sub, ncols);
            var gt = new object[ncols];
            // The bill count leaves out returns but keeps cancelled bills. For example, 10 rows
            // with 1 cancelled and 2 returns gives "Grand Total (8 bills, 1 cancelled, 2
            // returns)".
            gt[0] = "Grand Total (" + (reg.Rows.Count - returns) + " bills" + (cancelled > 0 ? ", " + cancelled + " cancelled" : string.Empty)
                 + (returns > 0 ? ", " + returns + " return" + (returns == 1 ? string.Empty : "s") : string.Empty) + ")";
            // Rounded totals fill the last nAmt cells. With 12 columns and 5 amounts that is
            // indexes 7 to 11, and the cells before them stay null.
            for (int i = 0; i < nAmt; i++) gt[ncols - nAmt + i] = App.R2(tot[i]);
            d.Rows.Add(new ReportRow(RowKind.Total, gt));
            // The footer text depends on the VAT mode, the book type and whether any return rows
            // were seen.
            d.FooterNote = (vatColumns
                ? "Prepared as per the IRD purchase / sales book format. Taxable amount = value of goods charged 13% VAT; non-taxable = VAT-exempt goods."
                : "PAN-registered business (not VAT registered): bills carry no VAT." + (sales ? string.Empty : " VAT paid on suppliers' VAT bills is included in the purchase value."))
                + " Goods: the first item of the bill (+ number of other items); quantity only when all items have the same unit."
                + (returns > 0 ? " Returns (" + (sales ? "credit" : "debit") + " notes) are shown with minus amounts; totals are net of returns." : string.Empty);
            return d;
        }

        // Goods name (+ others), quantity and unit per invoice id.
        private static Dictionary<long, string[]> GoodsSummary(DataTable reg)
        {
            // Maps invoice id to {first product name plus the count of other items, total
            // quantity, unit}. The quantity is kept as an invariant-culture string.
            var res = new Dictionary<long, string[]>();
            if (reg.Rows.Count == 0) return res;
            var ids = new List<string>();
            foreach (DataRow r in reg.Rows) ids.Add(Convert.ToInt64(r["id"]).ToString(
                System.Globalization.CultureInfo.InvariantCulture));
            // Ids are joined straight into the IN list as plain integers. Each chunk of up to 500
            // ids is queried and grouped on its own.
            for (int i = 0; i < ids.Count; i += 500)   // stay well under SQLite's host-parameter limit
            {
                string ins = string.Join(",", ids.GetRange(i, Math.Min(500, ids.Count - i)).ToArray());
                // Ordering by invoice id and then item id keeps each invoice's items together. It
                // also makes the first item the one with the lowest item id, and that item
                // supplies the name and reference unit.
                DataTable t = App.Db.Query("SELECT it.invoice_id, p.name, p.unit, it.qty FROM invoice_items it JOIN products p ON p.id=it.product_id"
                    + " WHERE it.invoice_id IN (" + ins + ") ORDER BY it.invoice_id, it.id");
                // Per-invoice accumulators. Because they are declared inside the chunk loop, one
                // chunk's groups never spill into the next.
                long cur = -1; string first = null, unit = null; bool oneUnit = true; double qty = 0; int count = 0;
                // Writes out the group that is still open. The guard on cur < 0 skips the call
                // made before any row is read, and the call on a chunk that returns no rows.
                Action flush = delegate
                {
                    if (cur < 0) return;
                    // With three items of 2 kg, 1 KG and 4 kg the result is {"Name  +2 more", "7",
                    // "kg"}. If any unit differed, the quantity and unit would both be empty
                    // strings.
                    res[cur] = new[] { first + (count > 1 ? "  +" + (count - 1) + " more" : string.Empty),
                        oneUnit ? qty.ToString("0.###", System.Globalization.CultureInfo.InvariantCulture) : string.Empty,
                        oneUnit ? unit : string.Empty };
                };
                foreach (DataRow r in t.Rows)
                {
                    long id = Convert.ToInt64(r[0]);
                    // A new invoice id closes the previous group and starts a fresh one from this
                    // row's name and unit.
                    if (id != cur) { flush(); cur = id; first = (string)r[1]; unit = (string)r[2]; oneUnit = true; qty = 0; count = 0; }
                    count++; qty += Convert.ToDouble(r[3]);
                    // Each unit is compared, ignoring case, with the first item's unit. Any
                    // mismatch blanks the quantity and unit for the whole invoice.
                    if (!string.Equals(unit, (string)r[2], StringComparison.OrdinalIgnoreCase)) oneUnit = false;
                }
                // Closes the last group of the chunk, which the loop itself never writes out.
                flush();
            }
            return res;
        }

        /// <summary>
        /// Turns "yyyy-mm" into a month name followed by the year, for example "2081-01" becomes
        /// NepaliDate.Months[0] + " 2081". Keys that are not seven characters long or hold no month
        /// from 1 to 12 are returned unchanged.
        /// </summary>
        private static string MonthName(string ym)
        {
            int m;
            return ym.Length == 7 && int.TryParse(ym.Substring(5, 2), out m) && m >= 1 && m <= 12
                ? NepaliDate.Months[m - 1] + " " + ym.Substring(0, 4) : ym;
        }

        /// <summary>
        /// Puts the label in column 0 and the rounded subtotals in the last sub.Length columns,
        /// leaving every other cell null. It relies on the amounts being the trailing columns.
        /// </summary>
        private static void AddSub(ReportData r, string label, double[] sub, int nc)
        {
            var a = new object[nc];
            a[0] = label;
            for (int i = 0; i < sub.Length; i++) a[nc - sub.Length + i] = App.R2(sub[i]);
            r.Rows.Add(new ReportRow(RowKind.Subtotal, a));
        }
        /// <summary>
        /// Groups products under a category heading and closes each group with a Value subtotal in
        /// column 8. Rows with the same category must come one after another, or a category will
        /// show up as several groups.
        /// </summary>
        public static ReportData Stock(DataTable st, string fyText, params string[] filters)
        {
            var d = new ReportData { Title = "Stock Report", FiscalYear = fyText, Landscape = true };
            foreach (var f in filters) if (!string.IsNullOrEmpty(f)) d.InfoLines.Add(f);
            d.Columns.Add(new ReportColumn("Code", 0.9f, ColKind.Text));
            d.Columns.Add(new ReportColumn("Product", 2.4f, ColKind.Text));
            d.Columns.Add(new ReportColumn("Unit", 0.6f, ColKind.Text));
            d.Columns.Add(new ReportColumn("Opening", 0.95f, ColKind.Qty));
            d.Columns.Add(new ReportColumn("Purchased", 0.95f, ColKind.Qty));
            d.Columns.Add(new ReportColumn("Sold", 0.95f, ColKind.Qty));
            d.Columns.Add(new ReportColumn("Closing", 0.95f, ColKind.Qty));
            d.Columns.Add(new ReportColumn("Avg Cost", 1.05f, ColKind.Number));
            d.Columns.Add(new ReportColumn("Value", 1.30f, ColKind.Number));
            d.Columns.Add(new ReportColumn("Status", 0.75f, ColKind.Text));
            string curCat = null;
            double sub = 0, total = 0;
            int low = 0;
            foreach (DataRow r in st.Rows)
            {
                string cat = Convert.ToString(r["Category"]);
                // A blank or DBNull category becomes one "(No category)" group, because
                // Convert.ToString turns DBNull into an empty string.
                if (cat == string.Empty) cat = "(No category)";
                // Closes the previous category before the heading of the next one is written.
                if (curCat != null && cat != curCat)
                {
                    d.Rows.Add(new ReportRow(RowKind.Subtotal,
                        new object[] { "Subtotal: " + curCat, null, null, null, null, null, null, null, App.R2(sub), null }));
                    sub = 0;
                }
                if (curCat != cat) d.Rows.Add(new ReportRow(RowKind.Heading, new object[] { cat.ToUpperInvariant() }));
                curCat = cat;
                double val = Convert.ToDouble(r["Value"]);
                sub += val;
                total += val;
                // Any status other than "OK" counts as needing attention, and the count is only
                // used in the footer.
                if ((string)r["Status"] != "OK") low++;
                d.Rows.Add(new ReportRow(RowKind.Normal,
                    new object[] { r["Code"], r["Product"], r["Unit"], r["Opening"], r["Purchased"], r["Sold"],
                        r["Closing"], r["Avg Cost"], val, r["Status"] }).WithTag(r["id"]));
            }
            // Closes the last category. When the table is empty, only the total row is added.
            if (curCat != null)
                d.Rows.Add(new ReportRow(RowKind.Subtotal,
                    new object[] { "Subtotal: " + curCat, null, null, null, null, null, null, null, App.R2(sub), null }));
            // The product count includes every input row, and the value is the rounded sum of the
            // unrounded row values.
            d.Rows.Add(new ReportRow(RowKind.Total, new object[] { "Total stock value (" + st.Rows.Count + " products)", null, null, null, null, null, null, null, App.R2(total), null }));
            d.FooterNote = "Valuation: weighted average purchase cost (excluding VAT). Status 'Low' = at or below minimum stock level." + (low > 0 ? " Items needing attention: " + low + "." : string.Empty);
            return d;
        }

        // Stock of every batch: one row per purchase batch with its own balance,
        // cost and selling price. Products are listed with their batches.
        public static ReportData BatchStock(string category, string search, bool onlyBalance, string fyText)
        {
            // Reads products and their batches itself through ProductService, one batch query per
            // listed product, rather than taking a prepared table.
            var d = new ReportData { Title = "Batch-wise Stock", FiscalYear = fyText, Landscape = true };
            d.InfoLines.Add("Stock of every purchase batch as on today. " + (onlyBalance ? "Batches with balance only." : "All batches."));
            d.Columns.Add(new ReportColumn("Code", 0.8f, ColKind.Text));
            d.Columns.Add(new ReportColumn("Product", 2.2f, ColKind.Text));
            d.Columns.Add(new ReportColumn("Batch", 1.1f, ColKind.Text));
            d.Columns.Add(new ReportColumn("First In (BS)", 0.95f, ColKind.Text));
            d.Columns.Add(new ReportColumn("In", 0.8f, ColKind.Qty));
            d.Columns.Add(new ReportColumn("Out", 0.8f, ColKind.Qty));
            d.Columns.Add(new ReportColumn("Balance", 0.85f, ColKind.Qty));
            d.Columns.Add(new ReportColumn("Cost/Unit", 0.95f, ColKind.Number));
            d.Columns.Add(new ReportColumn("Selling Price", 0.95f, ColKind.Number));
            d.Columns.Add(new ReportColumn("Value at Cost", 1.15f, ColKind.Number));
            double totalValue = 0;
            int rowsShown = 0;
            // The third argument to ProductService.List is passed as false here. Category and
            // search narrow the product list.
            foreach (DataRow p in ProductService.List(search, category, false).Rows)
            {
                long pid = (long)p["id"];
                foreach (DataRow b in ProductService.Batches(pid).Rows)
                {
                    double bal = Convert.ToDouble(b["Balance"]);
                    // The 1e-9 tolerance treats a balance left as floating-point residue after
                    // sales as zero, so fully used batches are hidden when onlyBalance is set.
                    if (onlyBalance && Math.Abs(bal) < 1e-9) continue;
                    // A missing cost is treated as 0, so the batch still appears with a zero
                    // value.
                    double cost = b["Cost"] is DBNull ? 0 : Convert.ToDouble(b["Cost"]);
                    double sp = b["SP"] is DBNull ? 0 : Convert.ToDouble(b["SP"]);
                    // A batch with no selling price, or a price of zero or less, falls back to the
                    // product's own Sales Price.
                    if (sp <= 0) sp = Convert.ToDouble(p["Sales Price"]);
                    string first = Convert.ToString(b["First"]);
                    // Value uses the unrounded cost. A balance of 12.5 at a cost of 40.333 gives
                    // R2(504.1625) = 504.16, while the Cost/Unit cell shows 40.33.
                    double val = App.R2(bal * cost);
                    totalValue += val;
                    rowsShown++;
                    // A First date starting with "0000" prints as "Opening" and one starting with
                    // "9999" prints blank. Any other value is converted to BS.
                    d.Rows.Add(new ReportRow(RowKind.Normal,
                        new object[] { p["Code"], p["Product"], b["Batch"],
                            first.StartsWith("0000") || first.StartsWith("9999") ? (first.StartsWith("0000") ? "Opening" : string.Empty) : NepaliDate.ToBS(first),
                            Convert.ToDouble(b["In"]), Convert.ToDouble(b["Out"]), bal, App.R2(cost), sp, val }).WithTag(p["id"]));
                }
            }
            // The total sums the rounded row values, so it matches the printed Value column.
            d.Rows.Add(new ReportRow(RowKind.Total, new object[] { "Total (" + rowsShown + " batches)", null, null, null, null, null, null, null, null, App.R2(totalValue) }));
            d.FooterNote = "Cost/Unit = landed cost of the batch (purchase value + customs + allocated import expenses, excluding VAT).";
            return d;
        }

        /// <summary>
        /// Running ledger of one product. The opening balance is worked out up to the start date,
        /// and each invoice line in the range then moves the balance in or out. Cancelled invoices
        /// are left out both before and inside the range. An unknown product id throws
        /// BizException.
        /// </summary>
        public static ReportData ProductMovement(long productId, DateTime from, DateTime to, string fyText)
        {
            var p = ProductService.Get(productId);
            if (p == null) throw new BizException("Product not found.");
            var d = new ReportData { Title = "Product Ledger - " + p["name"], FiscalYear = fyText, Landscape = true };
            d.InfoLines.Add("Product: " + p["code"] + " - " + p["name"] + "   Unit: " + p["unit"] + (Convert.ToString(p["hs_code"]) != string.Empty ? "   HS code: " + p["hs_code"] : string.Empty));
            d.InfoLines.Add("Period: " + ReportData.Period(from, to));
            d.Columns.Add(new ReportColumn("Date (BS)", 0.9f, ColKind.Text));
            d.Columns.Add(new ReportColumn("Bill No", 0.95f, ColKind.Text));
            d.Columns.Add(new ReportColumn("Type", 0.75f, ColKind.Text));
            d.Columns.Add(new ReportColumn("Party", 2.0f, ColKind.Text));
            d.Columns.Add(new ReportColumn("Batch", 0.9f, ColKind.Text));
            d.Columns.Add(new ReportColumn("In", 0.75f, ColKind.Qty));
            d.Columns.Add(new ReportColumn("Out", 0.75f, ColKind.Qty));
            d.Columns.Add(new ReportColumn("Balance", 0.85f, ColKind.Qty));
            d.Columns.Add(new ReportColumn("Rate", 0.85f, ColKind.Number));
            d.Columns.Add(new ReportColumn("Amount", 1.05f, ColKind.Number));
            // Opening = the product's opening stock + P and SR quantities − all other types'
            // quantities on invoices dated before from. For example, 10 + 5 purchased − 3 sold =
            // 12.
            double opening = Convert.ToDouble(p["opening_stock"]) + App.Db.ScalarDouble(
                @"SELECT COALESCE(SUM(CASE WHEN i.inv_type IN ('P','SR') THEN it.qty ELSE -it.qty END),0)
                FROM invoice_items it JOIN invoices i ON i.id=it.invoice_id WHERE it.product_id=? AND i.cancelled=0 AND i.inv_date < ?",
                productId, App.D(from));
            double bal = opening;
            double totIn = 0, totOut = 0;
            // The brought-forward row puts the opening figure in the Balance column, so the
            // running balance below visibly starts from it.
            d.Rows.Add(new ReportRow(RowKind.Subtotal, new object[] { NepaliDate.ToBS(from), null, "Opening", "Balance brought forward", null, null, null, opening, null, null }));
            // BETWEEN includes both ends. On the same date, rows sort by inv_type descending (SR,
            // S, PR, P) and then by invoice id.
            foreach (DataRow r in App.Db.Query(@"SELECT i.id, i.inv_date, i.inv_no, i.inv_type, pa.name AS party, it.batch_no, it.qty, it.rate, it.taxable
                    FROM invoice_items it JOIN invoices i ON i.id=it.invoice_id JOIN parties pa ON pa.id=i.party_id
                    WHERE it.product_id=? AND i.cancelled=0 AND i.inv_date BETWEEN ? AND ? ORDER BY i.inv_date, i.inv_type DESC, i.id",
                productId, App.D(from), App.D(to)).Rows)
            {
                string t = (string)r["inv_type"];
                bool isIn = t == "P" || t == "SR";
                double q = Convert.ToDouble(r["qty"]);
                // Purchases and sales returns add to the balance, and every other type subtracts.
                // This is the same sign rule as the opening query.
                if (isIn) { bal += q; totIn += q; } else { bal -= q; totOut += q; }
                // Each quantity is printed in the In or the Out column, with the other left null.
                // Rate and taxable amount come from the invoice line.
                d.Rows.Add(new ReportRow(RowKind.Normal,
                    new object[] { NepaliDate.ToBS(r["inv_date"]), r["inv_no"], InvoiceService.TypeName(t), r["party"],
                        r["batch_no"], isIn ? (object)q : null, isIn ? null : (object)q, bal, Convert.ToDouble(r["rate"]), Convert.ToDouble(r["taxable"]) }).WithTag(r["id"]));
            }
            // The closing row satisfies opening + totIn − totOut = bal. For example, 12 opening, 5
            // in and 3 out closes at 14.
            d.Rows.Add(new ReportRow(RowKind.Total, new object[] { "Closing", null, null, null, null, totIn, totOut, bal, null, null }));
            d.FooterNote = "Opening + In - Out = Closing. Rate and amount are bill values excluding VAT.";
            return d;
        }
        /// <summary>
        /// Filters a prepared stock table down to rows whose Status is not "OK" and shows how far
        /// each one is below its minimum.
        /// </summary>
        public static ReportData LowStock(DataTable st, DateTime asOn, string fyText)
        {
            var d = new ReportData { Title = "Low Stock (Re-order List)", FiscalYear = fyText };
            d.InfoLines.Add("As on " + NepaliDate.ToBS(asOn) + " BS. Products whose stock is at or below the minimum stock level.");
            d.Columns.Add(new ReportColumn("Code", 0.8f, ColKind.Text));
            d.Columns.Add(new ReportColumn("Product", 2.4f, ColKind.Text));
            d.Columns.Add(new ReportColumn("Category", 1.1f, ColKind.Text));
            d.Columns.Add(new ReportColumn("Unit", 0.6f, ColKind.Text));
            d.Columns.Add(new ReportColumn("Stock", 0.85f, ColKind.Qty));
            d.Columns.Add(new ReportColumn("Min Stock", 0.85f, ColKind.Qty));
            d.Columns.Add(new ReportColumn("Short By", 0.85f, ColKind.Qty));
            d.Columns.Add(new ReportColumn("Status", 0.90f, ColKind.Text));
            int n = 0, neg = 0;
            foreach (DataRow r in st.Rows)
            {
                if ((string)r["Status"] == "OK") continue;
                double closing = Convert.ToDouble(r["Closing"]);
                double min = Convert.ToDouble(r["Min Stock"]);
                n++;
                if (closing < 0) neg++;
                // Negative stock becomes an Alert row. Short By is max(0, min − closing), so a
                // closing of −2 against a minimum of 5 shows 7, and a closing above the minimum
                // but not "OK" shows 0.
                d.Rows.Add(new ReportRow(closing < 0 ? RowKind.Alert : RowKind.Normal,
                    new object[] { r["Code"], r["Product"], r["Category"], r["Unit"], closing, min, Math.Max(0, min - closing), r["Status"] }).WithTag(r["id"]));
            }
            // The footer counts listed rows and negative-stock rows. An empty list gets its own
            // all-clear message.
            d.FooterNote = n == 0 ? "All products are above their minimum stock level."
                : n + " product(s) to re-order" + (neg > 0 ? ", " + neg + " with negative stock (bold)." : ".") + " Set the minimum stock level in Products.";
            return d;
        }

        /// <summary>
        /// Lists every row from ProductService.ExpiryList and marks batches already past their
        /// expiry date. asOn is used both for the caption and for the day count.
        /// </summary>
        public static ReportData Expiry(DateTime asOn)
        {
            var d = new ReportData { Title = "Expiry Report" };
            d.InfoLines.Add("As on " + NepaliDate.ToBS(asOn) + " BS. Batches with stock and an expiry date.");
            d.Columns.Add(new ReportColumn("Code", 0.8f, ColKind.Text));
            d.Columns.Add(new ReportColumn("Product", 2.3f, ColKind.Text));
            d.Columns.Add(new ReportColumn("Batch", 1.0f, ColKind.Text));
            d.Columns.Add(new ReportColumn("Expiry (BS)", 1.0f, ColKind.Text));
            d.Columns.Add(new ReportColumn("Days Left", 0.8f, ColKind.Text));
            d.Columns.Add(new ReportColumn("Stock", 0.8f, ColKind.Qty));
            d.Columns.Add(new ReportColumn("Unit", 0.6f, ColKind.Text));
            int n = 0, expired = 0;
            foreach (DataRow r in ProductService.ExpiryList().Rows)
            {
                var exp = (DateTime)r["Expiry"];
                // Both sides are truncated to the date, so TotalDays is a whole number. Expiry on
                // asOn gives 0 days, and the day before asOn gives −1, which is shown as EXPIRED.
                int days = (int)(exp.Date - asOn.Date).TotalDays;
                if (days < 0) expired++;
                n++;
                d.Rows.Add(new ReportRow(days < 0 ? RowKind.Alert : RowKind.Normal,
                    new object[] { r["Code"], r["Product"], r["Batch"], NepaliDate.ToBS(exp),
                        days < 0 ? "EXPIRED" : days + " days", Convert.ToDouble(r["Balance"]), r["Unit"] }).WithTag(r["pid"]));
            }
            d.FooterNote = n + " batch(es)" + (expired > 0 ? ", " + expired + " already expired (shown bold)." : ".");
            return d;
        }
        /// <summary>
        /// Builds a printable bill, credit note or debit note from an Invoice. It combines the
        /// party record, the party details saved on the bill, optional line columns and a VAT or
        /// non-VAT summary. For a saved invoice it also attaches a callback that records each
        /// print.
        /// </summary>
        public static ReportData InvoiceDoc(Invoice inv)
        {
            var pt = PartyService.Get(inv.PartyId);
            var fy = FiscalYearService.Get(inv.FyId);
            // A party whose kind is "Cancelled" marks the whole document as cancelled, even if the
            // invoice's own Cancelled flag is false.
            bool cancelledParty = (string)pt["party_kind"] == "Cancelled";   // system placeholder
            // Name/PAN/address as recorded on the bill (an edited snapshot wins over a re-picked party).
            string pName = (string)pt["name"], pPan = pt["pan"] as string, pAddr = pt["address"] as string;
            // Unsaved invoices (Id of 0 or less) always use the party's current details. Saved
            // ones use the stored snapshot only if the same party is still selected and a name was
            // stored.
            if (inv.Id > 0)
            {
                DataTable bp = App.Db.Query("SELECT party_id, party_name, party_pan, party_address FROM invoices WHERE id=?", inv.Id);
                if (bp.Rows.Count > 0 && Convert.ToInt64(bp.Rows[0]["party_id"]) == inv.PartyId && !(bp.Rows[0]["party_name"] is DBNull))
                {
                    pName = (string)bp.Rows[0]["party_name"];
                    pPan = bp.Rows[0]["party_pan"] as string;
                    pAddr = bp.Rows[0]["party_address"] as string;
                }
            }
            // When noVatBreakdown is true, the summary shows one Net Amount line instead of the VAT
            // breakdown. This covers sales and sales returns dated outside the VAT period, and
            // purchases whose BillType is "P".
            bool noVatBreakdown = ((inv.Type == "S" || inv.Type == "SR") && !App.IsVat(inv.Date)) || (inv.Type == "P" && inv.BillType == "P");
            string title = inv.Type == "S" ? (App.IsVat(inv.Date) ? "INVOICE" : "BILL")
                : inv.Type == "SR" ? "CREDIT NOTE (SALES RETURN)"
                : inv.Type == "PR" ? "DEBIT NOTE (PURCHASE RETURN)" : "PURCHASE BILL";
            var d = new ReportData { Title = title, FiscalYear = fy == null ? string.Empty : fy.Name, FontSize = 10.5f };
            string mode = inv.PaymentMode;
            // Bank payments append the ledger name, for example "Bank (ledger name)". Returns
            // below may prefix this text with "Refund ".
            if (inv.PaymentMode == "Bank" && inv.BankLedgerId.HasValue)
                mode += " (" + App.Db.Scalar("SELECT name FROM ledgers WHERE id=?", inv.BankLedgerId.Value) + ")";
            d.Invoice = new InvoiceDocInfo
            {
                DocTitle = d.Title,
                PartyLabel = inv.Type == "S" || inv.Type == "SR" ? (inv.Type == "SR" ? "Customer" : "Bill To") : "Supplier",
                PartyName = pName, PartyAddress = pAddr,
                PartyPan = pPan, PartyMobile = pt["mobile"] as string,
                No = inv.No, DateBS = NepaliDate.ToBS(inv.Date), DateAD = App.D(inv.Date),
                Mode = mode, Fy = d.FiscalYear,
                Words = AmountInWords(inv.Total), Remarks = inv.Remarks,
                Cancelled = cancelledParty || inv.Cancelled,
                // A printed bill is marked so a later reprint is clearly a copy.
                CopyLabel = inv.PrintCount > 0 ? "COPY OF ORIGINAL - Print No. " + (inv.PrintCount + 1) : string.Empty
            };
            // Only saved invoices get the callback. It records the print and raises the in-memory
            // count, so a document built again afterwards is labelled as a copy.
            if (inv.Id > 0) d.AfterPrint = delegate(string how)
            { InvoiceService.MarkPrinted(inv.Id, how); inv.PrintCount++; };
            // For a return, the user's remarks become the Reason after a reference to the original
            // bill number and date. Credit returns are shown as adjusted in the party account, and
            // others as a refund.
            if (inv.IsReturn && inv.RefInvoiceId.HasValue)
            {
                DataTable o = App.Db.Query("SELECT inv_no, inv_date FROM invoices WHERE id=?", inv.RefInvoiceId.Value);
                if (o.Rows.Count > 0)
                    d.Invoice.Remarks = "Against bill no. " + o.Rows[0]["inv_no"] + " dated "
                        + NepaliDate.ToBS(o.Rows[0]["inv_date"]) + " BS.   Reason: " + inv.Remarks;
                if (inv.PaymentMode == "Credit")
                    d.Invoice.Mode = "Adjusted in party account";
                else
                    d.Invoice.Mode = "Refund " + d.Invoice.Mode;
            }
            // HS codes are cached per product, so a product appearing on several lines is looked
            // up once. A null result is stored as an empty string.
            var hsBy = new Dictionary<long, string>();
            bool anyHs = false, anyBatch = false, anyExpiry = false;
            foreach (InvoiceLine l in inv.Lines)
            {
                if (!hsBy.ContainsKey(l.ProductId))
                    hsBy[l.ProductId] = Convert.ToString(App.Db.Scalar("SELECT hs_code FROM products WHERE id=?", l.ProductId) ?? string.Empty);
                if (hsBy[l.ProductId] != string.Empty) anyHs = true;
                if (!string.IsNullOrEmpty(l.Batch)) anyBatch = true;
                if (l.Expiry.HasValue) anyExpiry = true;
            }
            // Each optional column appears only when its print setting is on and at least one line
            // has a value for it, so a bill never gets a column that is entirely blank.
            bool hsCol = App.PrintHsCode && anyHs;
            bool batchCol = App.PrintBatch && anyBatch;
            // Expiry is shown at purchase only and only when expiry date is used
            // (the setting toggles printing without losing recorded dates).
            bool expCol = inv.Type == "P" && App.UseExpiry && anyExpiry;
            // Particulars gives up width for each optional column, with a floor of 1.2. With HS
            // alone it gets 1.95. With all three it would get 0.4, which is raised to 1.2.
            float pf = 2.7f - (hsCol ? 0.75f : 0) - (batchCol ? 0.75f : 0) - (expCol ? 0.8f : 0);
            d.Columns.Add(new ReportColumn("S.N.", 0.42f, ColKind.Text));
            d.Columns.Add(new ReportColumn("Particulars", Math.Max(1.2f, pf), ColKind.Text));
            if (hsCol) d.Columns.Add(new ReportColumn("HS Code", 0.75f, ColKind.Text));
            if (batchCol) d.Columns.Add(new ReportColumn("Batch", 0.75f, ColKind.Text));
            if (expCol) d.Columns.Add(new ReportColumn("Expiry", 0.8f, ColKind.Text));
            d.Columns.Add(new ReportColumn("Qty", 0.70f, ColKind.Qty));
            d.Columns.Add(new ReportColumn("Unit", 0.60f, ColKind.Text));
            d.Columns.Add(new ReportColumn("Rate", 0.95f, ColKind.Number));
            d.Columns.Add(new ReportColumn("Disc.", 0.75f, ColKind.Number));
            d.Columns.Add(new ReportColumn("Amount", 1.10f, ColKind.Number));
            int sn = 1;
            foreach (InvoiceLine l in inv.Lines)
            {
                string name = l.ProductText;
                int dash = name.IndexOf(" - ");
                // Keeps only the text after the first " - ", so "A12 - Sugar" prints as "Sugar". A
                // name starting with " - " has dash 0 and is left unchanged.
                if (dash > 0) name = name.Substring(dash + 3);   // drop the item code
                // On a VAT bill, zero-rated lines are starred. The footer note explains the star
                // when their taxable total is above zero.
                if (l.VatRate == 0 && !noVatBreakdown) name += " *";
                // Other columns mirror the screen grid: code (dropped here — name is enough on paper), batch, expiry.
                var cells = new List<object> { (sn++).ToString(), name };
                // Optional cells are added in the same order as their columns, and the fixed five
                // follow. Changing either order would shift every later cell.
                if (hsCol) cells.Add(hsBy[l.ProductId]);
                if (batchCol) cells.Add(l.Batch ?? string.Empty);
                if (expCol) cells.Add(l.Expiry.HasValue ? NepaliDate.ToBS(l.Expiry.Value) : string.Empty);
                cells.AddRange(new object[] { l.Qty, l.Unit, l.Rate, l.Discount, l.Taxable });
                d.Rows.Add(new ReportRow(RowKind.Normal, cells.ToArray()));
            }
            double nt = 0;
            // Non-taxable total is the sum of the taxable values of the zero-rate lines. With a
            // bill Taxable of 1000 and nt of 200, the summary shows 200 non-taxable and 800
            // taxable.
            foreach (InvoiceLine l in inv.Lines) if (l.VatRate == 0) nt += l.Taxable;
            d.Summary.Add(new KeyValuePair<string, double>("Gross Amount", inv.Gross));
            d.Summary.Add(new KeyValuePair<string, double>("Less: Discount", inv.Discount));
            if (noVatBreakdown) d.Summary.Add(new KeyValuePair<string, double>("Net Amount", inv.Taxable));
            else
            {
                if (nt > 0) d.Summary.Add(new KeyValuePair<string, double>("Non-taxable Amount *", App.R2(nt)));
                d.Summary.Add(new KeyValuePair<string, double>("Taxable Amount", App.R2(inv.Taxable - nt)));
                d.Summary.Add(new KeyValuePair<string, double>(inv.VatInCost ? "VAT 13% (not claimable)" : "VAT 13%", inv.Vat));
            }
            // Returns label the last line as Total Credit or Total Debit, and every other type as
            // Grand Total.
            d.Summary.Add(new KeyValuePair<string, double>(inv.IsReturn ? "Total " + (inv.Type == "SR" ? "Credit" : "Debit") : "Grand Total", inv.Total));
            // Only sales bills can use the half page, and only when the invoice_paper setting is
            // "A5". Everything else prints on the A4 default.
            d.HalfPage = inv.Type == "S" && App.Setting("invoice_paper", "A4") == "A5";
            // The first 10 characters of CancelledAt are taken as the date. Any remarks built so
            // far, including a return's reference, are kept in parentheses after the cancel
            // reason.
            if (inv.Cancelled)   // cancelled bill: the reason and the date it is cancelled
                d.Invoice.Remarks = "CANCELLED" + (string.IsNullOrEmpty(inv.CancelledAt) ? string.Empty : " on " + NepaliDate.ToBS(inv.CancelledAt.Substring(0, 10)) + " BS")
                    + ". Reason: " + inv.CancelReason + (string.IsNullOrEmpty(d.Invoice.Remarks) ? string.Empty : "   (" + d.Invoice.Remarks + ")");
            // Sales documents get a receiver's signature, and purchase documents a checker's,
            // followed by preparer and company lines.
            d.Signatures.Add(inv.Type == "S" || inv.Type == "SR" ? "Received by" : "Checked by");
            d.Signatures.Add("Prepared by");
            d.Signatures.Add("For " + d.Company);
            if (nt > 0 && !noVatBreakdown) d.FooterNote = "* VAT-exempt (non-taxable) item.";
            return d;
        }
        #region Amount in words (Nepalese system)

        /// <summary>
        /// Index 0 is empty, so Two(0) and an exact tens value add no trailing word. Entries 10 to
        /// 19 cover the irregular teens.
        /// </summary>
        private static readonly string[] Ones = { "", "One", "Two", "Three", "Four", "Five", "Six", "Seven", "Eight", "Nine", "Ten",
            "Eleven", "Twelve", "Thirteen", "Fourteen", "Fifteen", "Sixteen", "Seventeen", "Eighteen", "Nineteen" };
        private static readonly string[] Tens = { "", "", "Twenty", "Thirty", "Forty", "Fifty", "Sixty", "Seventy", "Eighty", "Ninety" };

        /// <summary>
        /// Spells 0 to 99. Below 20 it reads Ones directly, otherwise it uses tens plus ones, so 45
        /// gives "Forty Five" and 0 gives an empty string.
        /// </summary>
        private static string Two(long n)
        {
            return n < 20 ? Ones[n] : Tens[n / 10] + (n % 10 > 0 ? " " + Ones[n % 10] : string.Empty);
        }

        // Indian/Nepali grouping: 11,22,33,44,55
        private static string Words(long n)
        {
            // Crores are spelled by recursion, so amounts of 100 crore or more still read
            // correctly. Each lower group is at most 99 after the modulo, so Two can spell it.
            if (n == 0) return "Zero";
            var parts = new List<string>();
            if (n >= 10000000) { parts.Add(Words(n / 10000000) + " Crore"); n %= 10000000; }
            if (n >= 100000) { parts.Add(Two(n / 100000) + " Lakh"); n %= 100000; }
            if (n >= 1000) { parts.Add(Two(n / 1000) + " Thousand"); n %= 1000; }
            if (n >= 100) { parts.Add(Ones[n / 100] + " Hundred"); n %= 100; }
            if (n > 0) parts.Add(Two(n));
            return string.Join(" ", parts.ToArray());
        }

        /// <summary>
        /// Rounds to paisa first, so 1250.499 becomes 1250.5. It then splits into whole rupees 1250
        /// and paisa 50, giving "Rupees One Thousand Two Hundred Fifty and Fifty Paisa Only". Zero
        /// paisa leaves out the " and ... Paisa" part.
        /// </summary>
        public static string AmountInWords(double amt)
        {
            long whole = (long)Math.Floor(Math.Round(amt, 2));
            long paisa = (long)Math.Round((Math.Round(amt, 2) - whole) * 100);
            return "Rupees " + Words(whole) + (paisa > 0 ? " and " + Two(paisa) + " Paisa" : string.Empty) + " Only";
        }
        #endregion
    }
}

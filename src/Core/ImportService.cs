/*
 * Reads products or parties from a filled .xlsx (MiniExcel) or .csv file into ImportRow objects,
 * checks every row against the same rules the editors and services apply, and imports the rows in
 * one transaction through ProductService and PartyService, so each one gets its licence,
 * permission and audit handling. A row is OK, Duplicate (already in the company or repeated in
 * the file) or Error; Import refuses unless every row is OK.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.IO;
using System.Text;
using MiniExcelLibs;

namespace Zenretra.Core
{
    /// <summary>One data row of an import file, keyed by the import column names.</summary>
    public class ImportRow
    {
        /// <summary>Sheet row number (header = row 1), or the CSV line number.</summary>
        public int ExcelRow;
        /// <summary>"OK", "Duplicate" or "Error".</summary>
        public string Status = "OK";
        /// <summary>
        /// Check fills this with the duplicate messages first, then the errors, joined by "; "; it
        /// is empty for an OK row. Import replaces it with the exception text on the row whose save
        /// failed.
        /// </summary>
        public string Message = string.Empty;
        /// <summary>
        /// Keys ignore case, so "vat %" and "VAT %" name the same column.
        /// </summary>
        public Dictionary<string, string> Values = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

        /// <summary>
        /// A missing column or a null value reads as the empty string, so the checks can compare
        /// with string.Empty without a null test.
        /// </summary>
        public string this[string col]
        {
            get { string v; return Values.TryGetValue(col, out v) && v != null ? v : string.Empty; }
        }
    }

    /// <summary>
    /// Load reads a file into rows and runs Check; Import runs Check again and saves only when no
    /// row is Duplicate or Error.
    /// </summary>
    public static class ImportService
    {
        /// <summary>
        /// These lists give both the sample's header order and the only header names Load
        /// recognises; any other header column is ignored.
        /// </summary>
        public static readonly string[] ProductCols = { "Code", "Name", "Category", "Unit", "Purchase Price", "Sales Price", "VAT %", "Min Stock", "HS Code" };
        public static readonly string[] PartyCols = { "Name", "Type", "PAN", "Address", "Mobile", "Email", "Credit Days", "Credit Limit" };
        static readonly string[] ProductRequired = { "Code", "Name", "Unit" };
        static readonly string[] PartyRequired = { "Name", "Type" };
        /// <summary>
        /// CheckParty matches a Type against these without regard to case and writes back this
        /// spelling.
        /// </summary>
        static readonly string[] PartyTypes = { "Customer", "Supplier", "Both" };

        /// <summary>An empty workbook whose first row holds the column names.</summary>
        public static void WriteSample(string path, bool products)
        {
            // The table has columns but no rows, so the saved sheet holds only the header row.
            DataTable t = new DataTable();
            foreach (string c in products ? ProductCols : PartyCols) t.Columns.Add(c);
            MiniExcel.SaveAs(path, t, true, products ? "Products" : "Parties", ExcelType.XLSX, null, true);
        }

        public static List<ImportRow> Load(string path, bool products)
        {
            // The extension is lower-cased first, so "DATA.XLSX" is accepted.
            string ext = Path.GetExtension(path).ToLowerInvariant();
            if (ext != ".xlsx" && ext != ".csv") throw new BizException("Choose an Excel workbook (.xlsx) or a CSV file (.csv).");
            // Raw rows as (row number, cells); a file still open in Excel can be read.
            List<KeyValuePair<int, string[]>> raw;
            using (FileStream fs = new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                raw = ext == ".xlsx" ? ReadXlsx(fs) : ReadCsv(fs);

            string[] cols = products ? ProductCols : PartyCols;
            // Leading blank rows are skipped, so the header is the first row with any non-blank
            // cell.
            int h = 0;
            while (h < raw.Count && IsBlank(raw[h].Value)) h++;
            if (h == raw.Count) throw new BizException("The file is empty. Fill the sample's rows below its header row.");
            // header cell -> position in the row, matched trimmed and case-insensitive
            Dictionary<string, int> at = new Dictionary<string, int>(StringComparer.OrdinalIgnoreCase);
            string[] head = raw[h].Value;
            // Header columns may come in any order. If a name appears twice, the first position
            // wins because of the ContainsKey test.
            for (int i = 0; i < head.Length; i++)
                foreach (string c in cols)
                    if (string.Equals((head[i] ?? string.Empty).Trim(), c, StringComparison.OrdinalIgnoreCase) && !at.ContainsKey(c)) at[c] = i;
            // Only the required columns must be present. A missing optional column reads as empty
            // for every row.
            foreach (string c in products ? ProductRequired : PartyRequired)
                if (!at.ContainsKey(c))
                    throw new BizException("The file has no '" + c + "' column in its header row.\nUse the sample's header row: " + string.Join(", ", cols) + ".");

            List<ImportRow> rows = new List<ImportRow>();
            // ExcelRow comes from the raw row's key, not from r, so messages name the true sheet
            // or CSV line even when blank rows were skipped.
            for (int r = h + 1; r < raw.Count; r++)
            {
                string[] cells = raw[r].Value;
                ImportRow ir = new ImportRow { ExcelRow = raw[r].Key };
                bool any = false;
                foreach (string c in cols)
                {
                    int i;
                    // A row shorter than the header gives empty values for its missing cells.
                    string v = at.TryGetValue(c, out i) && i < cells.Length ? (cells[i] ?? string.Empty).Trim() : string.Empty;
                    ir.Values[c] = v;
                    if (v != string.Empty) any = true;
                }
                // A row whose cells are all empty after trimming is dropped, so it is neither
                // checked nor numbered as an error.
                if (any) rows.Add(ir);
            }
            Check(rows, products);
            return rows;
        }

        /// <summary>
        /// Null or whitespace cells count as blank, and an empty array is blank.
        /// </summary>
        static bool IsBlank(string[] cells)
        {
            foreach (string s in cells) if (!string.IsNullOrWhiteSpace(s)) return false;
            return true;
        }

        /// <summary>First sheet; rows come back keyed by column letter and are counted from row 1.</summary>
        static List<KeyValuePair<int, string[]>> ReadXlsx(Stream s)
        {
            List<KeyValuePair<int, string[]>> list = new List<KeyValuePair<int, string[]>>();
            // n numbers the rows in the order the query yields them, starting at 1 for the header.
            int n = 0;
            foreach (object o in MiniExcel.Query(s, false, null, ExcelType.XLSX))
            {
                n++;
                IDictionary<string, object> d = (IDictionary<string, object>)o;
                List<string> cells = new List<string>();
                foreach (KeyValuePair<string, object> kv in d)
                {
                    // The key is a column letter such as "C", giving position 2.
                    int i = ColIndex(kv.Key);
                    while (cells.Count <= i) cells.Add(string.Empty);
                    cells[i] = Cell(kv.Value);
                }
                list.Add(new KeyValuePair<int, string[]>(n, cells.ToArray()));
            }
            return list;
        }

        static int ColIndex(string letters)
        {
            int i = 0;
            // The letters are read as base 26 with A=1. For "AB": 1*26 + 2 = 28, minus 1 gives
            // index 27.
            foreach (char c in letters.ToUpperInvariant()) i = i * 26 + (c - 'A' + 1);
            return i - 1;
        }

        static string Cell(object v)
        {
            if (v == null || v is DBNull) return string.Empty;
            // G15 keeps a PAN or mobile stored as a number as its digits, without float noise.
            if (v is double) return ((double)v).ToString("G15", CultureInfo.InvariantCulture);
            // A date cell becomes the same text that Db binds for DateTime values.
            if (v is DateTime) return App.D((DateTime)v);
            return Convert.ToString(v, CultureInfo.InvariantCulture);
        }

        /// <summary>RFC 4180 fields; UTF-8 (with or without BOM), else Windows-1252 as Excel saves CSV.</summary>
        static List<KeyValuePair<int, string[]>> ReadCsv(Stream s)
        {
            // The whole file is buffered so the encoding can be decided before any parsing.
            MemoryStream ms = new MemoryStream();
            s.CopyTo(ms);
            byte[] b = ms.ToArray();
            string text;
            // The three-byte UTF-8 BOM is dropped so it does not prefix the first header name.
            if (b.Length >= 3 && b[0] == 0xEF && b[1] == 0xBB && b[2] == 0xBF) text = Encoding.UTF8.GetString(b, 3, b.Length - 3);
            else
            {
                // A strict decoder throws on invalid byte sequences instead of substituting, and
                // that failure triggers the 1252 fallback.
                try { text = new UTF8Encoding(false, true).GetString(b); }
                catch (DecoderFallbackException) { text = Encoding.GetEncoding(1252).GetString(b); }
            }

            List<KeyValuePair<int, string[]>> list = new List<KeyValuePair<int, string[]>>();
            List<string> fields = new List<string>();
            StringBuilder f = new StringBuilder();
            // A quote outside quoted mode opens quoted mode even mid-field. For example, a"b"c
            // reads as abc.
            bool quoted = false;
            int line = 1, start = 1;
            for (int i = 0; i < text.Length; i++)
            {
                char c = text[i];
                if (quoted)
                {
                    // A doubled quote inside quotes stands for one literal quote and does not end
                    // the field.
                    if (c == '"' && i + 1 < text.Length && text[i + 1] == '"') { f.Append('"'); i++; }
                    else if (c == '"') quoted = false;
                    else { if (c == '\n') line++; f.Append(c); }
                }
                else if (c == '"') quoted = true;
                else if (c == ',') { fields.Add(f.ToString()); f.Length = 0; }
                else if (c == '\r') { }
                else if (c == '\n')
                {
                    fields.Add(f.ToString()); f.Length = 0;
                    list.Add(new KeyValuePair<int, string[]>(start, fields.ToArray()));
                    fields.Clear();
                    // The next record starts on the line after this newline. A CR is dropped
                    // outside quotes, so CRLF ends a record like LF.
                    start = ++line;
                }
                else f.Append(c);
            }
            // This keeps a last record that has no trailing newline. A file ending in a newline
            // adds no empty record here.
            if (f.Length > 0 || fields.Count > 0)
            {
                fields.Add(f.ToString());
                list.Add(new KeyValuePair<int, string[]>(start, fields.ToArray()));
            }
            return list;
        }

        public static void Check(List<ImportRow> rows, bool products)
        {
            // seenKeys holds product codes or party PANs already met in the file, and seenNames
            // holds party names. Both ignore case.
            HashSet<string> seenKeys = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            HashSet<string> seenNames = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            foreach (ImportRow r in rows)
            {
                List<string> err = new List<string>();
                List<string> dup = new List<string>();
                if (products) CheckProduct(r, err, dup, seenKeys);
                else CheckParty(r, err, dup, seenKeys, seenNames);
                // Duplicate messages are put ahead of errors. Any duplicate makes the row
                // Duplicate even with errors. For a repeated code plus a negative price: dup=1,
                // err=1, combined 2 ≠ 1, so the status is Duplicate.
                dup.AddRange(err);
                r.Status = dup.Count == err.Count ? (err.Count == 0 ? "OK" : "Error") : "Duplicate";
                r.Message = string.Join("; ", dup.ToArray());
            }
        }

        static void CheckProduct(ImportRow r, List<string> err, List<string> dup, HashSet<string> seen)
        {
            foreach (string c in ProductRequired)
                if (r[c] == string.Empty) err.Add(c + " is required");
            string code = r["Code"];
            if (code != string.Empty)
            {
                // A code already in the database is not added to seen, so each later row with that
                // code gets the database message instead of the repeated-in-file one.
                object used = App.Db.Scalar("SELECT name FROM products WHERE code=?", code);
                if (used != null) dup.Add("Code '" + code + "' is already used by '" + used + "'");
                else if (!seen.Add(code)) dup.Add("Code '" + code + "' is repeated in the file");
            }
            // A blank value passes as 0 through Num.
            foreach (string c in new[] { "Purchase Price", "Sales Price", "Min Stock" })
            {
                double v;
                if (!Num(r[c], out v)) err.Add(c + " must be a number");
                else if (v < 0) err.Add(c + " cannot be negative");
            }
            string vat = r["VAT %"];
            double rate;
            if (vat != string.Empty)
            {
                // Blank VAT is allowed here; Import fills in the default. "13.0" parses to 13 and
                // passes.
                if (!Num(vat, out rate) || (rate != 13 && rate != 0)) err.Add("VAT % must be 13 or 0");
                else if (rate == 13 && App.PanOnlyCompany) err.Add("VAT % must be 0 (the company is not VAT registered)");
            }
            if (r["HS Code"].Length > 20) err.Add("HS Code is too long (max 20 characters)");
        }

        static void CheckParty(ImportRow r, List<string> err, List<string> dup, HashSet<string> seenPan, HashSet<string> seenName)
        {
            foreach (string c in PartyRequired)
                if (r[c] == string.Empty) err.Add(c + " is required");
            string type = r["Type"];
            if (type != string.Empty)
            {
                // The canonical spelling is written back so Import's comparison with "Supplier"
                // matches input such as "supplier".
                string t = Array.Find(PartyTypes, x => string.Equals(x, type, StringComparison.OrdinalIgnoreCase));
                if (t == null) err.Add("Type must be Customer, Supplier or Both");
                else r.Values["Type"] = t;
            }
            string name = r["Name"];
            if (name != string.Empty)
            {
                // The database name check ignores case through NOCASE, and the in-file check
                // ignores case through seenName's comparer.
                if (App.Db.ScalarLong("SELECT COUNT(*) FROM parties WHERE name=? COLLATE NOCASE", name) > 0) dup.Add("A party named '" + name + "' already exists");
                else if (!seenName.Add(name)) dup.Add("Name '" + name + "' is repeated in the file");
            }
            string pan = r["PAN"];
            if (pan != string.Empty)
            {
                // Exactly nine ASCII digits pass. A PAN that fails this is not checked for
                // duplicates.
                bool digits = pan.Length == 9;
                foreach (char c in pan) if (c < '0' || c > '9') digits = false;
                if (!digits) err.Add("PAN must be 9 digits");
                else
                {
                    object used = App.Db.Scalar("SELECT name FROM parties WHERE pan=?", pan);
                    if (used != null) dup.Add("PAN " + pan + " is already used by '" + used + "'");
                    else if (!seenPan.Add(pan)) dup.Add("PAN " + pan + " is repeated in the file");
                }
            }
            if (r["Email"] != string.Empty && !r["Email"].Contains("@")) err.Add("Email is not valid");
            double days;
            // Blank passes as 0. "3,650" passes because commas are removed, while "1.5" fails the
            // whole-number test.
            if (!Num(r["Credit Days"], out days) || days != Math.Floor(days) || days < 0 || days > 3650) err.Add("Credit Days must be a whole number from 0 to 3650");
            double limit;
            if (!Num(r["Credit Limit"], out limit)) err.Add("Credit Limit must be a number");
            else if (limit < 0) err.Add("Credit Limit cannot be negative");
        }

        /// <summary>Like Ui.ParseNum: thousands separators allowed, blank is 0.</summary>
        static bool Num(string s, out double v)
        {
            // Commas are removed anywhere, not only as thousands groups, so "1,2" reads as 12.
            s = (s ?? string.Empty).Replace(",", string.Empty).Trim();
            v = 0;
            if (s == string.Empty) return true;
            // TryParse in the invariant culture accepts "NaN" and "Infinity", so those results are
            // refused separately.
            return double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, out v) && !double.IsNaN(v) && !double.IsInfinity(v);
        }

        /// <summary>
        /// The parse result is ignored and a failure yields 0, which only suits rows that Check has
        /// already passed.
        /// </summary>
        static double N(ImportRow r, string col) { double v; Num(r[col], out v); return v; }

        public static int Import(List<ImportRow> rows, bool products)
        {
            // Rows are checked again because the company data or the rows may have changed since
            // Load.
            Check(rows, products);
            foreach (ImportRow r in rows)
                if (r.Status != "OK") throw new BizException("Import works only when every row is OK. Correct or delete the marked rows first.");
            int n = 0;
            ImportRow cur = null;
            try
            {
                // All rows are saved in one transaction, so a failure on any row leaves none of
                // them saved.
                App.Db.InTransaction(delegate
                {
                    n = 0;
                    foreach (ImportRow r in rows)
                    {
                        // cur records the row being saved so a failure can be marked on that row.
                        cur = r;
                        if (products)
                        {
                            // A blank VAT defaults to 13, or to 0 when the company is PAN-only,
                            // matching what Check allows.
                            double vat = r["VAT %"] == string.Empty ? (App.PanOnlyCompany ? 0 : 13) : N(r, "VAT %");
                            long id = ProductService.Save(0, r["Code"], r["Name"], r["Category"], r["Unit"],
                                N(r, "Purchase Price"), N(r, "Sales Price"), vat, 0, N(r, "Min Stock"));
                            ProductService.SetExtra(id, r["HS Code"], false);
                        }
                        else
                        {
                            string type = r["Type"];
                            // Suppliers are saved with "Cr"; Customer and Both are saved with
                            // "Dr".
                            long id = PartyService.Save(0, r["Name"], r["Address"], r["PAN"], r["Mobile"], r["Email"], type, 0, type == "Supplier" ? "Cr" : "Dr");
                            // The cast to int is exact because Check limited Credit Days to whole
                            // numbers from 0 to 3650.
                            PartyService.SetCredit(id, (int)N(r, "Credit Days"), N(r, "Credit Limit"));
                        }
                        n++;
                    }
                    // cur is cleared after the last row, so a failure after the body, such as in
                    // COMMIT, marks no row.
                    cur = null;
                });
            }
            catch (Exception ex)
            {
                // The failing row carries the error text for display, and the exception is
                // rethrown to the caller.
                if (cur != null) { cur.Status = "Error"; cur.Message = ex.Message; }
                throw;
            }
            return n;
        }
    }
}

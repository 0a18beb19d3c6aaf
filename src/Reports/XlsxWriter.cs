/*
 * Writes one report as a single Excel sheet through MiniExcel. The company block, title, fiscal
 * year and info lines come first (a bill adds its party and document lines), then the column
 * headers, the rows, the summary and the footer note. Title and headers use the Excel captions
 * where the report sets them. Amounts and quantities in numeric columns are written as numbers
 * with a number format, everything else as text, and column widths follow the column weights.
 */
using System;
using System.Collections.Generic;
using MiniExcelLibs;
using MiniExcelLibs.Attributes;
using MiniExcelLibs.OpenXml;

namespace Zenretra.Reports
{
    public static class XlsxWriter
    {
        public static void Write(ReportData data, string path)
        {
            // The summary puts its label and amount in the last two columns, so it needs two.
            int n = Math.Max(data.Summary.Count > 0 ? 2 : 1, data.Columns.Count);
            var keys = new string[n];
            for (int i = 0; i < n; i++) keys[i] = ColName(i);
            var rows = new List<Dictionary<string, object>>();
            Action<object[]> add = delegate(object[] cells)
            {
                var row = new Dictionary<string, object>();
                for (int i = 0; i < n; i++) row[keys[i]] = i < cells.Length ? cells[i] : null;
                rows.Add(row);
            };
            Action<string> line = delegate(string s) { if (!string.IsNullOrWhiteSpace(s)) add(new object[] { s }); };

            line(data.Company);
            line(data.Address);
            if (!string.IsNullOrEmpty(data.Pan)) line("PAN: " + data.Pan);
            line(data.Contact);
            line(data.ExcelTitle ?? data.Title);
            if (!string.IsNullOrEmpty(data.FiscalYear)) line("Fiscal Year: " + data.FiscalYear);
            foreach (string s in data.InfoLines) line(s);
            InvoiceDocInfo inv = data.Invoice;
            if (inv != null)
            {
                if (inv.Cancelled) line("CANCELLED");
                line(inv.CopyLabel);
                line((inv.PartyLabel ?? "Party") + ": " + inv.PartyName);
                if (!string.IsNullOrEmpty(inv.PartyAddress)) line("Address: " + inv.PartyAddress);
                if (!string.IsNullOrEmpty(inv.PartyPan)) line("PAN: " + inv.PartyPan);
                if (!string.IsNullOrEmpty(inv.PartyMobile)) line("Mobile: " + inv.PartyMobile);
                line("No.: " + inv.No + "    Date: " + inv.DateBS + " BS (" + inv.DateAD + ")");
                if (!string.IsNullOrEmpty(inv.Mode)) line("Payment: " + inv.Mode);
            }
            add(new object[0]);

            if (data.Columns.Count > 0)
            {
                var head = new object[data.Columns.Count];
                for (int i = 0; i < head.Length; i++) head[i] = data.Columns[i].ExcelHeader ?? data.Columns[i].Header;
                add(head);
            }
            foreach (ReportRow r in data.Rows)
            {
                var cells = new object[data.Columns.Count];
                for (int i = 0; i < cells.Length && r.Values != null && i < r.Values.Length; i++)
                    cells[i] = Cell(r.Values[i], data.Columns[i].Kind);
                add(cells);
            }
            if (data.Summary.Count > 0)
            {
                add(new object[0]);
                foreach (KeyValuePair<string, double> kv in data.Summary)
                {
                    var cells = new object[n];
                    cells[n - 2] = kv.Key;
                    cells[n - 1] = kv.Value;
                    add(cells);
                }
            }
            if (inv != null)
            {
                line(string.IsNullOrEmpty(inv.Words) ? null : "In words: " + inv.Words);
                line(string.IsNullOrEmpty(inv.Remarks) ? null : "Remarks: " + inv.Remarks);
            }
            if (!string.IsNullOrEmpty(data.FooterNote))
            {
                add(new object[0]);
                foreach (string s in data.FooterNote.Split('\n')) line(s);
            }

            var cols = new DynamicExcelColumn[n];
            for (int i = 0; i < n; i++)
            {
                cols[i] = new DynamicExcelColumn(keys[i]) { Width = 14 };
                if (i >= data.Columns.Count) continue;
                ReportColumn c = data.Columns[i];
                cols[i].Width = Math.Max(6.0, Math.Round(c.Weight * 14.0, 1));
                if (c.Kind == ColKind.Number) cols[i].Format = "#,##0.00";
                else if (c.Kind == ColKind.Qty) cols[i].Format = "#,##0.###";
            }
            var cfg = new OpenXmlConfiguration { DynamicColumns = cols, TableStyles = TableStyles.None, AutoFilter = false, FreezeRowCount = 0 };
            MiniExcel.SaveAs(path, rows, printHeader: false, configuration: cfg, overwriteFile: true);
        }

        /// <summary>
        /// A number in a Number, Money or Qty column stays numeric; anything else becomes its
        /// text, and null an empty cell.
        /// </summary>
        private static object Cell(object v, ColKind k)
        {
            if (v == null || v is DBNull) return null;
            bool num = v is double || v is long || v is int || v is decimal;
            if (num && (k == ColKind.Number || k == ColKind.Qty)) return Convert.ToDouble(v);
            return ReportData.Fmt(v, ColKind.Text);
        }

        /// <summary>
        /// Column letters: 0 is A, 25 is Z, 26 is AA.
        /// </summary>
        private static string ColName(int i)
        {
            string s = string.Empty;
            for (i++; i > 0; i = (i - 1) / 26) s = (char)('A' + (i - 1) % 26) + s;
            return s;
        }
    }
}

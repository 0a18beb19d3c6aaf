/*
 * Holds the plain data a report is built from: columns with a width weight and kind, rows of
 * values with a kind and optional tag, and optional invoice or letter blocks, all gathered into a
 * ReportData. ReportData takes the company header from App when a database is open. Its static
 * helpers turn cell values into text by column kind and build the period line. The column and row
 * builders return the same instance, so calls can be chained.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Windows.Forms;
using Zenretra.Core;

namespace Zenretra.Reports
{
    public class ReportColumn
    {
        public string Header; public float Weight; public ColKind Kind;
        public string ExcelHeader;                 // optional override of the Excel column title
        public ReportColumn(string h, float w, ColKind k) { Header = h; Weight = w; Kind = k; }
        /// <summary>
        /// Sets the Excel title and returns this same column, so it can be chained straight after
        /// the constructor.
        /// </summary>
        public ReportColumn Xl(string excelHeader) { ExcelHeader = excelHeader; return this; }
        /// <summary>
        /// Only Number and Qty columns align right; every other kind aligns left.
        /// </summary>
        public bool RightAligned { get { return Kind == ColKind.Number || Kind == ColKind.Qty; } }
    }

    public class ReportRow
    {
        public object[] Values;
        public RowKind Kind;
        public object Tag;        // e.g. a ledger id
        public ReportRow(RowKind k, params object[] v) { Kind = k; Values = v; }
        public ReportRow WithTag(object t) { Tag = t; return this; }
    }

    /// Document block for an invoice-style report (Bill / TAX Invoice).
    public class InvoiceDocInfo
    {
        public string DocTitle;                 // "TAX INVOICE" or "BILL"
        public string PartyLabel, PartyName, PartyAddress, PartyPan, PartyMobile;
        public string No, DateBS, DateAD, Mode, Fy, Words, Remarks;
        public bool Cancelled;
        public string CopyLabel;                // optional "ORIGINAL" / "COPY"
    }

    /// Details for a letter-style report (party statement / balance confirmation).
    public class LetterInfo
    {
        public string RefNo, DateBS, PartyName, PartyAddress, PartyPan, FyName, PeriodText, BalanceText, BalanceDate;
        public List<KeyValuePair<string, double>> Figures = new List<KeyValuePair<string, double>>();
    }

    public class ReportData
    {
        public string Company, Address, Pan, Contact, Title, ExcelTitle, FiscalYear, FooterNote;
        public List<string> InfoLines = new List<string>();   // extra lines under the period (PARTY name, ledgers...)
        public List<ReportColumn> Columns = new List<ReportColumn>();
        public List<ReportRow> Rows = new List<ReportRow>();
        public List<KeyValuePair<string, double>> Summary = new List<KeyValuePair<string, double>>();
        public List<string> Signatures = new List<string>();
        public float FontSize = 10f;
        public Action<string> AfterPrint;      // optional: runs after the report is printed
        public bool Landscape;
        public bool HalfPage;                  // print on the top half of an A4 sheet
        public InvoiceDocInfo Invoice;         // fills a Bill/Invoice template
        public LetterInfo Letter;              // "Letter"-style template (Party-Statement / Balances-Confirmation)
        /// <summary>
        /// Set once when the object is built, not when it is printed.
        /// </summary>
        public DateTime GeneratedAt = DateTime.Now;

        public ReportData()
        {
            // When App.Db is null the header fields stay null, so the report has no company block
            // unless they are set by hand.
            if (App.Db != null) { Company = App.CompanyName; Address = App.CompanyAddress; Pan = App.CompanyPan; Contact = App.ContactLine; }
        }

        // ---------------------------------------------------------- formatting helpers
        public static string Fmt(object v, ColKind k)
        {
            if (v == null || v is DBNull) return "";
            // Only these four numeric types get number formatting; a float or a numeric string
            // falls through as plain text.
            if (v is double || v is long || v is int || v is decimal)
            {
                if (k == ColKind.Number) return Convert.ToDouble(v).ToString("#,##0.00", CultureInfo.InvariantCulture);
                // Whole quantities show no decimals and fractional ones show up to three: 5.0
                // gives "5", 1234.5 gives "1,234.5" and 2.12345 gives "2.123".
                if (k == ColKind.Qty) { double q = Convert.ToDouble(v); return q.ToString(q == Math.Floor(q) ? "#,##0" : "#,##0.###", CultureInfo.InvariantCulture); }
            }
            // Invariant culture keeps the text the same on any machine's locale.
            return Convert.ToString(v, CultureInfo.InvariantCulture);
        }

        public string SafeFileName(string ext)
        {
            string t = Title;
            // Invalid characters become underscores first, then spaces become underscores and
            // parentheses are dropped, so "Trial Balance (Summary)" becomes
            // "Trial_Balance_Summary".
            foreach (char c in Path.GetInvalidFileNameChars()) t = t.Replace(c, '_');
            // The stamp uses the current time, not GeneratedAt, to the minute, so two exports of
            // one title within the same minute get the same name.
            return t.Replace(' ', '_').Replace("(", "").Replace(")", "") + "_" + DateTime.Now.ToString("yyyyMMdd_HHmm") + ext;
        }

        /// "Period: 1 Shrawan 2082 to 32 Asar 2082 BS  (16 Jul 2025 to 15 Jul 2026 AD)"
        public static string Period(DateTime? from, DateTime? to)
        {
            // A missing bound reads "beginning" or "date" on the BS side and "..." on the AD side.
            if (from == null && to == null) return "Period: all dates";
            return "Period: " + (from.HasValue ? NepaliDate.ToBS(from.Value) : "beginning")
                 + " to " + (to.HasValue ? NepaliDate.ToBS(to.Value) : "date") + " BS  ("
                 + (from.HasValue ? App.D(from.Value) : "...") + " to " + (to.HasValue ? App.D(to.Value) : "...") + " AD)";
        }
    }
}

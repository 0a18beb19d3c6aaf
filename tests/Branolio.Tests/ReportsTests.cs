/*
 * Reports laid out, written and printed: a sales register that runs over two pages, a bill's PDF,
 * the Helvetica widths, wrapping in a narrow cell, an Excel export read back with MiniExcel, and
 * a saved bill printed to the cups-pdf queue. The company is made once through TestEnv on temp
 * folders; PDF text is read back with pdftotext.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using MiniExcelLibs;
using Xunit;
using Zenretra.Core;
using Zenretra.Reports;

namespace Branolio.Tests
{
    /// <summary>
    /// Every test that calls Company() works on one shared company, and the static fields below
    /// hold its ids. The customer, product and 45 bills are made the first time and reused after
    /// that.
    /// </summary>
    public class ReportsTests
    {
        /// <summary>
        /// Makes the check-and-build in Company() run one caller at a time, so the bills are not
        /// saved twice.
        /// </summary>
        static readonly object Gate = new object();
        static long _party, _product, _bill;
        static FiscalYear _fy;

        /// <summary>
        /// One company with a customer, a product with opening stock and 45 sales bills, made once
        /// through TestEnv.
        /// </summary>
        static void Company()
        {
            lock (Gate)
            {
                // A non-zero _bill alone is not enough. The company is built again whenever no
                // database is open, so _party, _product and _bill always refer to a company that
                // was just made.
                if (_bill > 0 && App.Db != null) return;
                TestEnv.NewCompany("Reports Test " + Guid.NewGuid().ToString("N").Substring(0, 6));
                _fy = FiscalYearService.Default();
                _party = PartyService.Save(0, "Ram Traders & Sons", "Lalitpur", "600000001", "9800000000", "", "Customer", 0, "Dr");
                _product = ProductService.Save(0, "P1", "Basmati Rice", "", "kg", 80, 100, 13, 1000, 0);
                // Each bill is 2 kg at 100 with 13% VAT: 200 + 26 = 226. All 45 bills come to
                // 10,170, the figure checked by the register and Excel tests. Dates run from day 1
                // to day 45 of the fiscal year, inside the register's period.
                for (int i = 1; i <= 45; i++)
                {
                    var inv = new Invoice { Type = "S", FyId = _fy.Id, No = "S-" + i, Date = _fy.Start.AddDays(i), PartyId = _party, PaymentMode = "Cash" };
                    inv.Lines.Add(new InvoiceLine { ProductId = _product, ProductText = "P1 - Basmati Rice", Unit = "kg", Qty = 2, Rate = 100, VatRate = 13 });
                    // Only the id of the last bill (S-45) is kept. It marks the company as built,
                    // and it is the bill that the PDF and print tests load.
                    _bill = InvoiceService.Save(inv);
                }
            }
        }

        static string PdfText(string pdf)
        {
            // The path is quoted so that spaces survive. The "-" argument sends the text to
            // standard output, and pages are separated by form feeds.
            var p = Process.Start(new ProcessStartInfo("pdftotext", "\"" + pdf + "\" -") { UseShellExecute = false, RedirectStandardOutput = true });
            // Standard output is read to the end before WaitForExit. Otherwise a large output
            // could fill the pipe and leave both processes waiting.
            string text = p.StandardOutput.ReadToEnd();
            p.WaitForExit();
            return text;
        }

        /// <summary>
        /// Each call gets a new name under TestEnv.Root, so a test never reads a file that another
        /// test wrote.
        /// </summary>
        static string TempFile(string ext) { return Path.Combine(TestEnv.Root, "report-" + Guid.NewGuid().ToString("N") + ext); }

        static ReportData SalesRegister()
        {
            // The register covers the fiscal year from start to end, so it holds all 45 bills.
            return ReportBuilder.Register("S", InvoiceService.Register("S", null, _fy.Start, _fy.End, null, ""), _fy.Name, ReportData.Period(_fy.Start, _fy.End));
        }

        [Fact]
        public void Sales_register_repeats_the_header_on_every_page_and_totals_once()
        {
            Company();
            string pdf = TempFile(".pdf");
            PdfWriter.Write(SalesRegister(), pdf);
            // The split on form feeds leaves an empty piece after the last page, and the filter
            // drops it, so pages.Length is the real page count.
            string[] pages = PdfText(pdf).Split('\f').Where(s => s.Trim().Length > 0).ToArray();
            Assert.True(pages.Length >= 2);
            foreach (string page in pages) Assert.Contains("Buyer's Name", page);
            Assert.Single(Enumerable.Range(0, pages.Length).Where(i => pages[i].Contains("Grand Total (45 bills)")));
            // The 10,170.00 total is 45 bills × 226.
            Assert.Contains("10,170.00", pages[pages.Length - 1]);   // 45 x 226
            Assert.Contains("Page 2 of " + pages.Length, pages[1]);
        }

        [Fact]
        public void Bill_pdf_holds_party_lines_and_amount_in_words()
        {
            Company();
            Invoice inv = InvoiceService.Load(_bill);
            string pdf = TempFile(".pdf");
            PdfWriter.Write(ReportBuilder.InvoiceDoc(inv), pdf);
            // Splitting on whitespace and joining with single spaces removes line breaks, so a
            // phrase that pdftotext wrapped across lines still matches.
            string text = string.Join(" ", PdfText(pdf).Split((char[])null, StringSplitOptions.RemoveEmptyEntries));
            Assert.Contains("Ram Traders & Sons", text);
            Assert.Contains("Basmati Rice", text);
            Assert.Contains("226.00", text);
            Assert.Contains(ReportBuilder.AmountInWords(inv.Total), text);
        }

        [Fact]
        public void Width_uses_helvetica_metrics_and_pdf_character_mapping()
        {
            // At size 1000 the width equals the glyph's width in font units: 944 for Helvetica "W"
            // and 611 for bold "b".
            Assert.Equal(944f, ReportLayout.Width("W", 1000, false));
            Assert.Equal(611f, ReportLayout.Width("b", 1000, true));
            // The en dash is expected to measure as a hyphen. A Devanagari letter is expected to
            // measure as "?", the width of whatever character stands in for it.
            Assert.Equal(ReportLayout.Width("-", 10, false), ReportLayout.Width("–", 10, false));
            Assert.Equal(ReportLayout.Width("?", 10, false), ReportLayout.Width("क", 10, false));
            Assert.Equal(0f, ReportLayout.Width(null, 10, false));
        }

        [Fact]
        public void Long_text_wraps_inside_its_cell()
        {
            var r = new ReportData { Title = "Wrap" };
            r.Columns.Add(new ReportColumn("Details", 1, ColKind.Text));
            r.Columns.Add(new ReportColumn("Amount", 1, ColKind.Number));
            string words = string.Join(" ", Enumerable.Repeat("particulars", 30));
            r.Rows.Add(new ReportRow(RowKind.Alert, words, 5.0));
            List<DrawOp> ops = ReportLayout.Build(r).SelectMany(p => p.Ops).Where(o => o.Type == OpType.Text && o.Text.StartsWith("particulars")).ToList();
            // A4 is 595.28 pt wide. Taking off two 36 pt margins leaves 523.28, and half of that
            // is 261.64. The Amount column therefore starts at 36 + 261.64 = 297.64.
            float amountX = 36 + (595.28f - 72) / 2;   // A4 portrait, 36 pt margins, two equal columns
            Assert.True(ops.Count > 1);
            // Every wrapped piece must be bold and must end before the Amount column starts.
            Assert.All(ops, o => Assert.True(o.Bold && o.X + ReportLayout.Width(o.Text, o.Size, o.Bold) <= amountX));
            // Joining the pieces with spaces must give back the original text, so no word was
            // lost, repeated or split.
            Assert.Equal(words, string.Join(" ", ops.Select(o => o.Text)));
        }

        [Fact]
        public void Report_saved_as_excel_reads_back_with_title_headers_and_numeric_total()
        {
            Company();
            ReportData r = SalesRegister();
            string xlsx = TempFile(".xlsx");
            XlsxWriter.Write(r, xlsx);
            // With no header row, MiniExcel returns each row as a dictionary keyed by column
            // letter ("A", "B", ...).
            var rows = MiniExcel.Query(xlsx).Cast<IDictionary<string, object>>().ToList();
            Assert.Contains(rows, x => (x["A"] as string) == r.ExcelTitle);
            IDictionary<string, object> head = rows.First(x => (x["A"] as string) == r.Columns[0].ExcelHeader);
            Assert.Equal(r.Columns[2].ExcelHeader, head["C"]);
            IDictionary<string, object> total = rows.First(x => (x["A"] as string ?? "").StartsWith("Grand Total"));
            // The total must come back as a double, which proves it was written as a numeric cell
            // and not as text.
            Assert.Equal(10170.0, Assert.IsType<double>(total["H"]));
        }

        [Fact]
        public void Printing_a_saved_bill_counts_it_and_a_preview_does_not()
        {
            Company();
            // The timer closes the preview dialog so that Preview can return, since no user is
            // there to close it.
            var t = new Timer { Interval = 300 };
            t.Tick += delegate
            {
                foreach (Form f in Application.OpenForms)
                    if (f is PrintPreviewDialog) { t.Stop(); f.Close(); break; }
            };
            t.Start();
            ReportPrinter.Preview(ReportBuilder.InvoiceDoc(InvoiceService.Load(_bill)));
            t.Dispose();
            Assert.Equal(0, InvoiceService.Load(_bill).PrintCount);

            // Print must raise the bill's print count from 0 to 1. From then on the bill document
            // carries a copy label.
            ReportPrinter.Print(ReportBuilder.InvoiceDoc(InvoiceService.Load(_bill)));
            Invoice after = InvoiceService.Load(_bill);
            Assert.Equal(1, after.PrintCount);
            Assert.StartsWith("COPY OF ORIGINAL", ReportBuilder.InvoiceDoc(after).Invoice.CopyLabel);
        }
    }
}

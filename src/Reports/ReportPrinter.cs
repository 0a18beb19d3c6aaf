/*
 * Shows and prints a report's laid-out pages through System.Drawing.Printing. Preview opens the
 * standard print preview dialog; Print sends the pages to the default printer and then lets the
 * report record the print. Both draw the same pages ReportLayout builds for the PDF, in the
 * graphics' default unit (1/100 inch) with the points scaled by hand, since Mono places text in
 * device units whatever the page unit says.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Printing;
using System.Windows.Forms;
using Zenretra.Core;

namespace Zenretra.Reports
{
    public static class ReportPrinter
    {
        private static readonly bool Mono = Type.GetType("Mono.Runtime") != null;

        public static void Preview(ReportData r)
        {
            using (PrintDocument doc = Document(r))
            using (var dlg = new PrintPreviewDialog())
            {
                // Mono's preview sizes its page images from PaperSize alone, ignoring Landscape,
                // so a landscape report is previewed on a paper of swapped size; the print
                // button goes back to the printer's settings.
                PageSettings forPrint = (PageSettings)doc.DefaultPageSettings.Clone();
                if (forPrint.Landscape && Mono)
                {
                    PaperSize p = forPrint.PaperSize;
                    doc.DefaultPageSettings.Landscape = false;
                    doc.DefaultPageSettings.PaperSize = new PaperSize(p.PaperName, p.Height, p.Width);
                }
                PageSettings forPreview = doc.DefaultPageSettings;
                dlg.Document = doc;
                dlg.Text = "Print Preview - " + r.Title;
                dlg.Width = 1000; dlg.Height = 760;
                dlg.StartPosition = FormStartPosition.CenterScreen;
                // Esc closes the preview, as it does the program's own dialogs.
                dlg.KeyPreview = true;
                dlg.KeyDown += delegate(object s, KeyEventArgs e) { if (e.KeyCode == Keys.Escape) dlg.Close(); };
                // Mono's preview toolbar (a ToolBar, where .NET has a ToolStrip) only logs its
                // print button, so the button is wired to the printer here.
                foreach (Control c in dlg.Controls)
                {
                    var tb = c as ToolBar;
                    if (tb == null) continue;
                    tb.ButtonClick += delegate(object s, ToolBarButtonClickEventArgs e)
                    {
                        if (!(e.Button.Tag is int) || (int)e.Button.Tag != 0) return;
                        doc.PrintController = new StandardPrintController();
                        doc.DefaultPageSettings = forPrint;
                        try { doc.Print(); }
                        finally { doc.DefaultPageSettings = forPreview; }
                    };
                }
                dlg.ShowDialog(Form.ActiveForm);
            }
        }

        public static void Print(ReportData r)
        {
            using (PrintDocument doc = Document(r))
                doc.Print();
        }

        /// <summary>
        /// A document that draws the report's pages. A run that sent every page to the printer
        /// (the Print command, or the print button of the preview) ends with AfterPrint("Printed");
        /// drawing the preview does not.
        /// </summary>
        private static PrintDocument Document(ReportData r)
        {
            if (PrinterSettings.InstalledPrinters.Count == 0)
                throw new BizException("No printer is installed. Add a printer, or save the report as PDF.");
            List<LayoutPage> pages = ReportLayout.Build(r);
            var doc = new PrintDocument { DocumentName = r.Title ?? "Report" };
            // A half page prints on the top half of an A4 sheet.
            doc.DefaultPageSettings.Landscape = r.Landscape && !r.HalfPage;
            foreach (PaperSize ps in doc.PrinterSettings.PaperSizes)
                if (ps.Kind == PaperKind.A4) { doc.DefaultPageSettings.PaperSize = ps; break; }
            int next = 0, printed = 0;
            doc.BeginPrint += delegate { next = 0; printed = 0; };
            doc.PrintPage += delegate(object s, PrintPageEventArgs e)
            {
                bool preview = doc.PrintController != null && doc.PrintController.IsPreview;
                Draw(e.Graphics, pages[next], e.PageSettings, preview);
                if (!preview) printed++;
                next++;
                e.HasMorePages = next < pages.Count;
            };
            doc.EndPrint += delegate
            {
                if (printed == pages.Count && r.AfterPrint != null) r.AfterPrint("Printed");
            };
            return doc;
        }

        private static void Draw(Graphics g, LayoutPage page, PageSettings ps, bool preview)
        {
            // Shapes follow the default unit, 1/100 inch (a point is 1/72 inch). Mono draws text
            // in device units: the preview bitmap's pixels are 1/100 inch too, the printer's are
            // points.
            float k = 100f / 72f;
            float kt = Mono && !preview ? 1f : k;
            float ox = 0, oy = 0;
            // Windows puts the origin at the printable area; Mono at the paper's corner.
            if (!Mono && !preview) { ox = ps.HardMarginX; oy = ps.HardMarginY; }
            var fonts = new Dictionary<string, Font>();
            try
            {
                foreach (DrawOp d in page.Ops)
                {
                    switch (d.Type)
                    {
                        case OpType.Fill:
                            int c = (int)Math.Round(d.Gray * 255);
                            using (var b = new SolidBrush(Color.FromArgb(c, c, c)))
                                g.FillRectangle(b, d.X * k - ox, d.Y * k - oy, d.W * k, d.H * k);
                            break;
                        case OpType.Line:
                            using (var p = new Pen(Color.Black, d.Size * k))
                                g.DrawLine(p, d.X * k - ox, d.Y * k - oy, d.W * k - ox, d.H * k - oy);
                            break;
                        case OpType.Text:
                            string key = d.Size + (d.Bold ? "b" : "r");
                            Font f;
                            if (!fonts.TryGetValue(key, out f))
                                fonts[key] = f = new Font("Helvetica", d.Size * kt, d.Bold ? FontStyle.Bold : FontStyle.Regular, GraphicsUnit.World);
                            FontFamily ff = f.FontFamily;
                            // Y is the baseline; GDI+ wants the top of the line. libgdiplus puts
                            // the baseline 0.728 em below the top (measured with Nimbus Sans), not
                            // at the cell ascent it reports.
                            float asc = Mono ? 0.728f : ff.GetCellAscent(f.Style) / (float)ff.GetEmHeight(f.Style);
                            float top = d.Y - d.Size * asc;
                            float tx = d.X * kt - ox, ty = top * kt - oy;
                            using (var sf = new StringFormat(StringFormat.GenericTypographic))
                            {
                                sf.FormatFlags |= StringFormatFlags.NoWrap | StringFormatFlags.MeasureTrailingSpaces;
                                if (d.Align == 0) g.DrawString(d.Text, f, Brushes.Black, tx, ty, sf);
                                else
                                {
                                    sf.Alignment = d.Align == 1 ? StringAlignment.Far : StringAlignment.Center;
                                    g.DrawString(d.Text, f, Brushes.Black, new RectangleF(tx, ty, d.W * kt, d.Size * kt * 1.5f), sf);
                                }
                            }
                            break;
                    }
                }
            }
            finally
            {
                foreach (Font f in fonts.Values) f.Dispose();
            }
        }
    }
}

/*
 * Turns the pages of one or more reports into one PDF. Each report is laid out into pages, each
 * page's draw instructions become a content stream, and all objects are written with a
 * cross-reference table. Write just wraps a single report for WriteMany. The catalog, page tree,
 * fonts and info take objects 1 to 5, and each page then adds a stream and a page object. Layout y
 * runs downward, so every y is flipped against the page height.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text;

namespace Zenretra.Reports
{
    // Rudimentary PDF 1.4 writer. No external libraries, no compression.
    // Resources: Helvetica / Helvetica-Bold, WinAnsiEncoding.
    // Koordináták: a ReportLayout logikai rendszerében (origó bal-felül, y lefelé);
    // itt vissza fordítjuk a PDF egyedi formájára.
    public static class PdfWriter
    {
        /// <summary>
        /// Writes at most two decimals and always uses a dot, whatever the system culture: 3.456
        /// becomes 3.46.
        /// </summary>
        private static string N(float v) { return v.ToString("0.##", CultureInfo.InvariantCulture); }

        private static string Esc(string s)
        {
            var sb = new StringBuilder();
            foreach (char c in s ?? string.Empty)
            {
                char m = c;
                // Dashes are mapped before the range check, since they lie above 255 and would
                // otherwise turn into '?'.
                if (m == '–' || m == '—') m = '-';          // en/em → gondolatjel
                if (m > 255 || m < 32) m = '?';             // WinAnsiEncoding
                // Backslash and parentheses delimit PDF literal strings, so each gets a leading
                // backslash.
                if (m == '\\' || m == '(' || m == ')') sb.Append('\\');
                sb.Append(m);
            }
            return sb.ToString();
        }

        public static void Write(ReportData r, string path)
        {
            WriteMany(new List<ReportData> { r }, path);
        }

        public static void WriteMany(List<ReportData> reports, string path)
        {
            var pages = new List<LayoutPage>();
            foreach (ReportData r in reports) pages.AddRange(ReportLayout.Build(r));
            // The list must not be empty; the page size comes from the first report and applies to
            // every page.
            ReportData first = reports[0];
            float pw = first.Landscape ? 841.89f : 595.28f;
            float ph = first.Landscape ? 595.28f : 841.89f;
            if (first.HalfPage) { pw = 595.28f; ph = 420.94f; } // 210x148,5 mm

            // --- objektumok (1-től) ---
            var objs = new List<string>();
            objs.Add("<< /Type /Catalog /Pages 2 0 R >>");                       // 1
            // This placeholder is kept at index 1 so it stays object 2; it is filled once all page
            // references are known.
            objs.Add(null);                                                       // 2 Pages (utólag)
            objs.Add("<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>");      // 3
            objs.Add("<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica-Bold /Encoding /WinAnsiEncoding >>"); // 4
            objs.Add("<< /Title (" + Esc(first.Title) + ") /Producer (BRANOLIO) /CreationDate (D:" + DateTime.Now.ToString("yyyyMMddHHmmss") + ") >>"); // 5
            var kidRefs = new List<string>();
            foreach (LayoutPage lp in pages)
            {
                var ops = new StringBuilder();
                foreach (DrawOp d in lp.Ops)
                {
                    switch (d.Type)
                    {
                        case OpType.Fill:
                            // Flips y to the rectangle's bottom edge, e.g. ph 841.89, Y 100, H 20
                            // gives 721.89; 0 g then resets to black.
                            ops.Append(N(d.Gray)).Append(" g ")
                               .Append(N(d.X)).Append(' ').Append(N(ph - d.Y - d.H)).Append(' ').Append(N(d.W)).Append(' ').Append(N(d.H)).Append(" re f 0 g\n");
                            break;
                        case OpType.Line:
                            // For a line, W and H hold the end point's x and y, flipped like Y.
                            ops.Append(N(d.Size)).Append(" w ")
                               .Append(N(d.X)).Append(' ').Append(N(ph - d.Y)).Append(" m ").Append(N(d.W)).Append(' ').Append(N(ph - d.H)).Append(" l S\n");
                            break;
                        case OpType.Text:
                            float tw = ReportLayout.Width(d.Text, d.Size, d.Bold);
                            float tx = d.X;
                            // With X 100, W 200 and a text width of 50, right alignment starts at
                            // 250 and centre at 175.
                            if (d.Align == 1) tx = d.X + d.W - tw;
                            else if (d.Align == 2) tx = d.X + (d.W - tw) / 2f;
                            ops.Append("BT /").Append(d.Bold ? "F2 " : "F1 ").Append(N(d.Size)).Append(" Tf ")
                               .Append(N(tx)).Append(' ').Append(N(ph - d.Y)).Append(" Td (").Append(Esc(d.Text)).Append(") Tj ET\n");
                            break;
                    }
                }
                string content = ops.ToString();
                // Length counts Latin-1 bytes, the same encoding used for writing, so it matches
                // the bytes written.
                objs.Add("<< /Length " + Encoding.GetEncoding(28591).GetByteCount(content) + " >>\nstream\n" + content + "endstream");
                int contentIndex = objs.Count; // az imént hozzáadott stream objektum száma (1-től)
                objs.Add("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 " + N(pw) + " " + N(ph) + "] /Resources << /Font << /F1 3 0 R /F2 4 0 R >> >> /Contents " + contentIndex + " 0 R >>");
                // Objects 1 to 5 are fixed, so two pages give content 6, page 7, content 8, page
                // 9.
                kidRefs.Add((objs.Count) + " 0 R");
            }
            objs[1] = "<< /Type /Pages /Kids [" + string.Join(" ", kidRefs.ToArray()) + "] /Count " + kidRefs.Count + " >>";

            Encoding latin1 = Encoding.GetEncoding(28591);
            using (var ms = new MemoryStream())
            {
                Action<string> w = (s) => { byte[] b = latin1.GetBytes(s); ms.Write(b, 0, b.Length); };
                w("%PDF-1.4\n%\u00E2\u00E3\u00CF\u00D3\n");
                var offsets = new long[objs.Count];
                for (int i = 0; i < objs.Count; i++)
                {
                    // Each object's byte offset is recorded before it is written, for the xref
                    // table.
                    offsets[i] = ms.Position;
                    w((i + 1) + " 0 obj\n" + objs[i] + "\nendobj\n");
                }
                long xref = ms.Position;
                w("xref\n0 " + (objs.Count + 1) + "\n");
                w("0000000000 65535 f \n");
                foreach (long o in offsets) w(o.ToString("0000000000") + " 00000 n \n");
                w("trailer\n<< /Size " + (objs.Count + 1) + " /Root 1 0 R /Info 5 0 R >>\nstartxref\n" + xref + "\n%%EOF\n");
                File.WriteAllBytes(path, ms.ToArray());
            }
        }
    }
}

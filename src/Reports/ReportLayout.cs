/*
 * Lays one ReportData out on pages of fill, line and text instructions, in points from the
 * top-left of a page the size PdfWriter gives it. A plain report gets the company block, title and
 * info lines, then its table with a shaded header repeated on every page, then the summary, footer
 * note and signatures; a bill and a confirmation letter get their own templates. Every page ends
 * with "Page n of m". Text widths come from the Helvetica metrics, so wrapped and right-aligned
 * text lands where PdfWriter and the printer draw it.
 */
using System;
using System.Collections.Generic;
using System.Globalization;

namespace Zenretra.Reports
{
    /// <summary>
    /// Builds the drawing instructions for a report: Build picks a template on a Builder, the
    /// template fills pages, and Finish stamps the footers. The Builder holds the current page and
    /// a cursor Y that grows down the page. Every block calls Need before it draws, and Need starts
    /// a new page when the block would pass Bottom. NewPage draws the short header on continuation
    /// pages, and also the column header while a table is in progress. Finish runs last because
    /// "Page n of m" needs the final page count. Width is the one measure that wrapping, fitting,
    /// shrinking and alignment all share.
    /// </summary>
    public static class ReportLayout
    {
        /// <summary>
        /// Advance widths (1/1000 em) of Helvetica for WinAnsi codes 32 to 255, from the Adobe
        /// Core14 AFM metrics. Codes WinAnsi leaves unused show the bullet, so they carry its
        /// width.
        /// </summary>
        private static readonly short[] Regular =
        {
            278, 278, 355, 556, 556, 889, 667, 191, 333, 333, 389, 584, 278, 333, 278, 278,
            556, 556, 556, 556, 556, 556, 556, 556, 556, 556, 278, 278, 584, 584, 584, 556,
            1015, 667, 667, 722, 722, 667, 611, 778, 722, 278, 500, 667, 556, 833, 722, 778,
            667, 778, 722, 667, 611, 722, 667, 944, 667, 667, 611, 278, 278, 278, 469, 556,
            333, 556, 556, 500, 556, 556, 278, 556, 556, 222, 222, 500, 222, 833, 556, 556,
            556, 556, 333, 500, 278, 556, 500, 722, 500, 500, 500, 334, 260, 334, 584, 350,
            556, 350, 222, 556, 333, 1000, 556, 556, 333, 1000, 667, 333, 1000, 350, 611, 350,
            350, 222, 222, 333, 333, 350, 556, 1000, 333, 1000, 500, 333, 944, 350, 500, 667,
            278, 333, 556, 556, 556, 556, 260, 556, 333, 737, 370, 556, 584, 333, 737, 333,
            400, 584, 333, 333, 333, 556, 537, 278, 333, 333, 365, 556, 834, 834, 834, 611,
            667, 667, 667, 667, 667, 667, 1000, 722, 667, 667, 667, 667, 278, 278, 278, 278,
            722, 722, 778, 778, 778, 778, 778, 584, 778, 722, 722, 722, 722, 667, 667, 611,
            556, 556, 556, 556, 556, 556, 889, 500, 556, 556, 556, 556, 278, 278, 278, 278,
            556, 556, 556, 556, 556, 556, 556, 584, 611, 556, 556, 556, 556, 500, 556, 500        };

        /// <summary>
        /// The same table for Helvetica-Bold.
        /// </summary>
        private static readonly short[] BoldW =
        {
            278, 333, 474, 556, 556, 889, 722, 238, 333, 333, 389, 584, 278, 333, 278, 278,
            556, 556, 556, 556, 556, 556, 556, 556, 556, 556, 333, 333, 584, 584, 584, 611,
            975, 722, 722, 722, 722, 667, 611, 778, 722, 278, 556, 722, 611, 833, 722, 778,
            667, 778, 722, 667, 611, 722, 667, 944, 667, 667, 611, 333, 278, 333, 584, 556,
            333, 556, 611, 556, 611, 556, 333, 611, 611, 278, 278, 556, 278, 889, 611, 611,
            611, 611, 389, 556, 333, 611, 556, 778, 556, 556, 500, 389, 280, 389, 584, 350,
            556, 350, 278, 556, 500, 1000, 556, 556, 333, 1000, 667, 333, 1000, 350, 611, 350,
            350, 278, 278, 500, 500, 350, 556, 1000, 333, 1000, 556, 333, 944, 350, 500, 667,
            278, 333, 556, 556, 556, 556, 280, 556, 333, 737, 370, 556, 584, 333, 737, 333,
            400, 584, 333, 333, 333, 611, 556, 278, 333, 333, 365, 556, 834, 834, 834, 611,
            722, 722, 722, 722, 722, 722, 1000, 722, 667, 667, 667, 667, 278, 278, 278, 278,
            722, 722, 778, 778, 778, 778, 778, 584, 778, 722, 722, 722, 722, 667, 667, 611,
            556, 556, 556, 556, 556, 556, 889, 556, 556, 556, 556, 556, 278, 278, 278, 278,
            611, 611, 611, 611, 611, 611, 611, 584, 611, 611, 611, 611, 611, 556, 611, 556        };

        /// <summary>
        /// Text width in points. Characters are mapped as PdfWriter writes them: dashes become
        /// '-', anything below 32 or above 255 becomes '?'.
        /// </summary>
        public static float Width(string text, float size, bool bold)
        {
            // Null and empty text both measure zero, so callers can measure optional fields
            // without checking them first.
            if (string.IsNullOrEmpty(text)) return 0f;
            short[] t = bold ? BoldW : Regular;
            int sum = 0;
            foreach (char c in text)
            {
                char m = c;
                if (m == '–' || m == '—') m = '-';
                // After this mapping m lies in 32..255, so m - 32 indexes 0..223, which is exactly
                // the 224 entries of each table. A character such as an accented letter above 255
                // is measured as '?'.
                if (m > 255 || m < 32) m = '?';
                sum += t[m - 32];
            }
            // The sum is in thousandths of an em, so it is scaled by the font size: a sum of 5000
            // at size 10 gives 50 points.
            return sum * size / 1000f;
        }

        public static List<LayoutPage> Build(ReportData r)
        {
            // A letter takes precedence over an invoice. When both are set, only the letter
            // template is used.
            var b = new Builder(r);
            if (r.Letter != null) b.Letter();
            else if (r.Invoice != null) b.Invoice();
            else b.Report();
            // Finish always runs, so even a template that drew nothing leaves one page with its
            // footer.
            b.Finish();
            return b.Pages;
        }

        private class Builder
        {
            /// <summary>
            /// Inner padding in points on each side of a table cell and above and below its lines.
            /// </summary>
            private const float Pad = 2.5f;
            public readonly List<LayoutPage> Pages = new List<LayoutPage>();
            private readonly ReportData R;
            /// <summary>
            /// PW and PH are the page size, M is the margin, F is the base font size, and Ft is the
            /// table font, one point smaller.
            /// </summary>
            private readonly float PW, PH, M, Left, Right, Top, Bottom, F, Ft;
            private LayoutPage _page;
            /// <summary>
            /// Distance in points from the top of the page to where the next block starts. It only
            /// grows, until NewPage resets it to Top.
            /// </summary>
            private float Y;
            /// <summary>
            /// While true, every page break redraws the column header at the top of the new page.
            /// </summary>
            private bool _tableOn;
            /// <summary>
            /// Used by the continuation-page header. Invoice replaces it with the document title
            /// and number before the first page exists.
            /// </summary>
            private string _shortTitle;
            /// <summary>
            /// Column left edges and widths, filled by SetupColumns. They must be set before
            /// TableHeader or Row runs.
            /// </summary>
            private float[] _cx, _cw;

            public Builder(ReportData r)
            {
                R = r;
                // Page size as PdfWriter sets it: A4 portrait, A4 landscape, or the top half of A4.
                PW = r.HalfPage || !r.Landscape ? 595.28f : 841.89f;
                PH = r.HalfPage ? 420.94f : r.Landscape ? 595.28f : 841.89f;
                M = r.HalfPage ? 24f : 36f;
                // Bottom sits 6 points above the bottom margin. On A4 portrait it is 841.89 - 36 -
                // 6 = 799.89, and the footer baseline lands lower, at 822.09.
                Left = M; Right = PW - M; Top = M; Bottom = PH - M - 6f;
                // A font size of zero or below falls back to 10, so Ft becomes 9.
                F = r.FontSize > 0 ? r.FontSize : 10f;
                Ft = F - 1f;
                _shortTitle = r.Title;
            }

            // ------------------------------------------------------------ primitives
            private void Text(string s, float x, float baseline, float w, float size, bool bold, int align)
            {
                if (string.IsNullOrEmpty(s)) return;
                // Align is 0 for left, 1 for right and 2 for centred within the box [x, x+w].
                // Blank strings add no instruction.
                _page.Ops.Add(new DrawOp { Type = OpType.Text, X = x, Y = baseline, W = w, Size = size, Bold = bold, Text = s, Align = align });
            }

            private void Line(float x1, float y1, float x2, float y2, float width)
            {
                // For a line, W and H carry the end point, not a width and a height.
                _page.Ops.Add(new DrawOp { Type = OpType.Line, X = x1, Y = y1, W = x2, H = y2, Size = width });
            }

            private void Fill(float x, float y, float w, float h, float gray)
            {
                _page.Ops.Add(new DrawOp { Type = OpType.Fill, X = x, Y = y, W = w, H = h, Gray = gray });
            }

            private static bool Blank(string s) { return string.IsNullOrWhiteSpace(s); }

            private static float Lh(float size) { return size * 1.25f; }

            /// <summary>
            /// Splits text into lines no wider than width: on '\n', then between words, and inside
            /// a word that is wider than the line. Leading spaces of a paragraph are kept.
            /// </summary>
            private static List<string> Wrap(string text, float width, float size, bool bold)
            {
                var lines = new List<string>();
                // Removing '\r' makes CRLF text split like LF text. Each paragraph, even an empty
                // one, yields at least one line, so blank lines keep their space.
                foreach (string para in (text ?? string.Empty).Replace("\r", string.Empty).Split('\n'))
                {
                    string p = para.Replace('\t', ' ');
                    int ind = 0;
                    while (ind < p.Length && p[ind] == ' ') ind++;
                    string cur = p.Substring(0, ind);
                    // An indent wider than half the line is dropped, so it cannot leave almost no
                    // room for the words.
                    if (Width(cur, size, bold) > width / 2) cur = string.Empty;
                    bool has = false;
                    foreach (string tok in p.Substring(ind).Split(' '))
                    {
                        // Extra spaces before the first word are skipped. Later empty tokens keep
                        // the doubled spaces inside a line.
                        if (!has && tok.Length == 0) continue;
                        string cand = has ? cur + " " + tok : cur + tok;
                        // A candidate line that still fits is kept and the next word is tried.
                        // Otherwise the current line is flushed before the word is placed on its
                        // own.
                        if (Width(cand, size, bold) <= width) { cur = cand; has = true; continue; }
                        if (has) { lines.Add(cur.TrimEnd()); cur = string.Empty; has = false; }
                        string word = tok;
                        // A single character wider than the line is placed anyway; the Length > 1
                        // test keeps this loop from running forever.
                        while (word.Length > 1 && Width(cur + word, size, bold) > width)
                        {
                            // At least one character goes on each broken line, so the word always
                            // shrinks and the loop ends.
                            int n = 1;
                            while (n < word.Length && Width(cur + word.Substring(0, n + 1), size, bold) <= width) n++;
                            // Break after a hyphen or slash when one fits ("B2083-" / "0001").
                            int brk = word.Substring(0, n).LastIndexOfAny(new[] { '-', '/' });
                            // A hyphen or slash at the first position is not used, and one at the
                            // end would leave an empty remainder, so it is not used either.
                            if (brk > 0 && brk + 1 < word.Length) n = brk + 1;
                            lines.Add(cur + word.Substring(0, n));
                            cur = string.Empty;
                            word = word.Substring(n);
                        }
                        // The rest of a broken word starts the next line. The flag records whether
                        // cur already holds a word, which decides whether the next token is joined
                        // with a space.
                        cur += word; has = word.Length > 0;
                    }
                    lines.Add(cur.TrimEnd());
                }
                return lines;
            }

            /// <summary>
            /// Cuts text to width, ending it with "..." when anything was dropped.
            /// </summary>
            private static string Fit(string s, float width, float size, bool bold)
            {
                // When even "..." is wider than the width, the loop empties s and the result is
                // "..." alone.
                if (Width(s, size, bold) <= width) return s;
                while (s.Length > 0 && Width(s + "...", size, bold) > width) s = s.Substring(0, s.Length - 1);
                return s + "...";
            }

            private void NewPage()
            {
                _page = new LayoutPage();
                Pages.Add(_page);
                Y = Top;
                // The first page gets its full header from the template instead. Later pages get
                // the compact company and title line.
                if (Pages.Count > 1) ShortHeader();
                // Repeating the column header here keeps every page of a long table labelled.
                if (_tableOn) TableHeader();
            }

            private void Need(float h)
            {
                // A block taller than a whole page still gets just one new page and then runs past
                // Bottom.
                if (Y + h > Bottom) NewPage();
            }

            /// <summary>
            /// Writes wrapped lines from the current Y, aligned in [x, x+w], moving Y down.
            /// </summary>
            private void Para(string s, float x, float w, float size, bool bold, int align)
            {
                if (Blank(s)) return;
                foreach (string l in Wrap(s, w, size, bold))
                {
                    Need(Lh(size));
                    // The baseline sits at 0.93 of the font size below the line's top, leaving
                    // room for ascenders inside the line height of 1.25 times the size.
                    Text(l, x, Y + size * 0.93f, w, size, bold, align);
                    Y += Lh(size);
                }
            }

            private void Centered(string s, float size, bool bold) { Para(s, Left, Right - Left, size, bold, 2); }

            // ------------------------------------------------------------ headers and footer
            private void CompanyBlock()
            {
                Centered(R.Company, F + 5f, true);
                // Centered goes through Para, which skips blank text, so a missing address or
                // contact takes no space.
                Centered(R.Address, F - 1f, false);
                if (!Blank(R.Pan)) Centered("PAN: " + R.Pan, F - 1f, false);
                Centered(R.Contact, F - 1f, false);
            }

            private void FullHeader()
            {
                CompanyBlock();
                Y += 4f;
                Centered(R.Title, F + 3f, true);
                if (!Blank(R.FiscalYear)) Centered("Fiscal Year: " + R.FiscalYear, F - 1f, false);
                foreach (string info in R.InfoLines) Centered(info, F - 1f, false);
                Y += 6f;
            }

            private void ShortHeader()
            {
                // Company name on the left and short title on the right each get half the width
                // less 6 points, so the two never touch.
                float half = (Right - Left) / 2f - 6f;
                float b = Y + F * 0.93f;
                if (!Blank(R.Company)) Text(Fit(R.Company, half, F, true), Left, b, half, F, true, 0);
                if (!Blank(_shortTitle)) Text(Fit(_shortTitle, half, F, true), Right - half, b, half, F, true, 1);
                Y += Lh(F) + 2f;
                Line(Left, Y, Right, Y, 0.5f);
                Y += 6f;
            }

            public void Finish()
            {
                if (Pages.Count == 0) NewPage();
                // Letters carry no generated-time or page-number footer.
                if (R.Letter != null) return;
                string gen = "Generated " + R.GeneratedAt.ToString("dd-MMM-yyyy HH:mm", CultureInfo.InvariantCulture);
                // The footer baseline lies inside the bottom margin, below Bottom, so it never
                // collides with the body.
                float fy = PH - M * 0.55f;
                for (int i = 0; i < Pages.Count; i++)
                {
                    _page = Pages[i];
                    Text(gen, Left, fy, Right - Left, 7.5f, false, 0);
                    // Both footer texts share one box and one baseline: the date is left-aligned
                    // and the page number right-aligned.
                    Text("Page " + (i + 1) + " of " + Pages.Count, Left, fy, Right - Left, 7.5f, false, 1);
                }
            }

            // ------------------------------------------------------------ table
            private void SetupColumns()
            {
                int n = R.Columns.Count;
                float sum = 0;
                // Negative weights count as zero.
                foreach (ReportColumn c in R.Columns) sum += Math.Max(0f, c.Weight);
                _cx = new float[n]; _cw = new float[n];
                float x = Left;
                for (int i = 0; i < n; i++)
                {
                    // When every weight is zero, the columns share the width equally. Otherwise
                    // each gets its share of the weight: weights 1 and 3 on A4 portrait's 523.28
                    // points give 130.82 and 392.46.
                    _cw[i] = sum > 0 ? (Right - Left) * Math.Max(0f, R.Columns[i].Weight) / sum : (Right - Left) / n;
                    _cx[i] = x;
                    x += _cw[i];
                }
            }

            /// <summary>
            /// A text cell may use at most 60% of the printable height. On A4 portrait with Ft 9
            /// that is 763.89 × 0.6 / 11.25, or 40 lines.
            /// </summary>
            private int MaxLines { get { return Math.Max(1, (int)((Bottom - Top) * 0.6f / Lh(Ft))); } }

            private void TableHeader()
            {
                int n = R.Columns.Count;
                var lines = new List<string>[n];
                var sizes = new float[n];
                int most = 1;
                for (int i = 0; i < n; i++)
                {
                    // A header word wider than its column gets a smaller type before it is
                    // broken ("Payment", not "Paymen" / "t").
                    float avail = _cw[i] - 2 * Pad, fs = Ft;
                    foreach (string word in (R.Columns[i].Header ?? string.Empty).Split(' ', '\n'))
                        while (fs > 6f && Width(word, fs, true) > avail) fs -= 0.5f;
                    sizes[i] = fs;
                    // A null header wraps to one empty line, so the column still gets its shaded
                    // space.
                    lines[i] = Wrap(R.Columns[i].Header, avail, fs, true);
                    most = Math.Max(most, lines[i].Count);
                }
                // The header is as tall as its column with the most lines. The height always uses
                // Ft, even where a column's text was shrunk.
                float h = most * Lh(Ft) + 2 * Pad;
                // The shading is added first so that the rules and text drawn after it paint over
                // it.
                Fill(Left, Y, Right - Left, h, 0.85f);
                Line(Left, Y, Right, Y, 0.5f);
                for (int i = 0; i < n; i++)
                    for (int k = 0; k < lines[i].Count; k++)
                        Text(lines[i][k], _cx[i] + Pad, Y + Pad + Ft * 0.93f + k * Lh(Ft), _cw[i] - 2 * Pad, sizes[i], true, R.Columns[i].RightAligned ? 1 : 0);
                Y += h;
                Line(Left, Y, Right, Y, 0.5f);
            }

            private class Cell { public int Col; public float W, Size; public List<string> Lines; }

            private void Row(ReportRow row)
            {
                int n = R.Columns.Count;
                bool bold = row.Kind != RowKind.Normal;
                // Labels of subtotal, total and heading rows spill over the empty cells to their
                // right ("Grand Total (...)" in a narrow date column).
                bool spill = row.Kind != RowKind.Normal && row.Kind != RowKind.Alert;
                object[] v = new object[n];
                // Missing values stay null, which formats as an empty cell. Values beyond the
                // column count are ignored.
                for (int i = 0; i < n && row.Values != null && i < row.Values.Length; i++) v[i] = row.Values[i];
                var cells = new List<Cell>();
                int most = 1;
                for (int i = 0; i < n; i++)
                {
                    bool num = v[i] is double || v[i] is long || v[i] is int || v[i] is decimal;
                    string s = ReportData.Fmt(v[i], R.Columns[i].Kind);
                    // An empty cell gets no Cell at all, so it cannot add height, and a spilling
                    // label can cover it.
                    if (s.Length == 0) continue;
                    float w = _cw[i];
                    if (spill && !R.Columns[i].RightAligned)
                        for (int j = i + 1; j < n && (v[j] == null || v[j] is DBNull); j++) w += _cw[j];
                    var c = new Cell { Col = i, W = w, Size = Ft };
                    float avail = w - 2 * Pad;
                    if (num)
                    {
                        // A number is never wrapped or cut: it shrinks until it fits.
                        while (c.Size > 4f && Width(s, c.Size, bold) > avail) c.Size -= 0.5f;
                        c.Lines = new List<string> { s };
                    }
                    else
                    {
                        c.Lines = Wrap(s, avail, Ft, bold);
                        if (c.Lines.Count > MaxLines)
                        {
                            c.Lines.RemoveRange(MaxLines, c.Lines.Count - MaxLines);
                            // The last kept line gets "..." appended and is then cut back to fit,
                            // so truncation always shows.
                            c.Lines[MaxLines - 1] = Fit(c.Lines[MaxLines - 1] + "...", avail, Ft, bold);
                        }
                    }
                    most = Math.Max(most, c.Lines.Count);
                    cells.Add(c);
                }
                float h = most * Lh(Ft) + 2 * Pad;
                // Reserving the full row height keeps a row from splitting across pages. On a
                // break, NewPage redraws the header because _tableOn is set.
                Need(h + 2f);
                if (row.Kind == RowKind.Subtotal) { Fill(Left, Y, Right - Left, h, 0.93f); Line(Left, Y, Right, Y, 0.4f); }
                // Total rows get a heavier rule above and below, which is why Table adds no
                // closing rule after a final total.
                if (row.Kind == RowKind.Total) { Line(Left, Y, Right, Y, 0.75f); Line(Left, Y + h, Right, Y + h, 0.75f); }
                foreach (Cell c in cells)
                    for (int k = 0; k < c.Lines.Count; k++)
                        Text(c.Lines[k], _cx[c.Col] + Pad, Y + Pad + Ft * 0.93f + k * Lh(Ft), c.W - 2 * Pad, c.Size, bold, R.Columns[c.Col].RightAligned ? 1 : 0);
                Y += h;
            }

            private void Table()
            {
                if (R.Columns.Count == 0) return;
                SetupColumns();
                _tableOn = true;
                // Room for about a header and a row is required before starting, so a header is
                // never left alone at the foot of a page.
                Need(Lh(Ft) * 3 + 4 * Pad);
                TableHeader();
                foreach (ReportRow row in R.Rows) Row(row);
                // Cleared before the summary and notes, so page breaks after the table do not
                // repeat the column header.
                _tableOn = false;
                if (R.Rows.Count == 0 || R.Rows[R.Rows.Count - 1].Kind != RowKind.Total) Line(Left, Y, Right, Y, 0.5f);
                Y += 6f;
            }

            // ------------------------------------------------------------ after the table
            private void Summary()
            {
                if (R.Summary.Count == 0) return;
                // The summary sits in the right half of the page, at most 260 points wide.
                float w = Math.Min(260f, (Right - Left) * 0.5f), x = Right - w;
                for (int i = 0; i < R.Summary.Count; i++)
                {
                    // The last summary entry is treated as the total: it gets a rule above, bold
                    // type and 1 extra point of space.
                    bool last = i == R.Summary.Count - 1;
                    Need(Lh(F));
                    if (last) Line(x, Y, Right, Y, 0.5f);
                    string amt = ReportData.Fmt(R.Summary[i].Value, ColKind.Number);
                    // The amount's width, plus 8 points, is reserved first. The label is then cut
                    // to fit whatever is left.
                    float aw = Width(amt, F, last) + 8f;
                    float b = Y + F * 0.93f + (last ? 1f : 0f);
                    Text(Fit(R.Summary[i].Key ?? string.Empty, w - aw - Pad, F, last), x + Pad, b, w - aw - Pad, F, last, 0);
                    Text(amt, x, b, w - Pad, F, last, 1);
                    Y += Lh(F) + (last ? 1f : 0f);
                }
                Y += 4f;
            }

            private void FooterNote()
            {
                if (Blank(R.FooterNote)) return;
                Y += 2f;
                // Each line of the note is wrapped as its own paragraph, so explicit line breaks
                // in the note are kept.
                foreach (string l in R.FooterNote.Split('\n')) Para(l, Left, Right - Left, F - 1f, false, 0);
            }

            /// <summary>
            /// Signature lines spread evenly near the bottom of the last page; a single one sits
            /// at the right.
            /// </summary>
            private void Signatures()
            {
                int n = R.Signatures.Count;
                if (n == 0) return;
                float labelY = Bottom - 4f;
                float lineY = labelY - F - 2f;
                // The signature lines are placed from Bottom, not from Y. A new page is started
                // only when the content already reaches within 24 points of the line.
                if (Y > lineY - 24f) NewPage();
                // Dividing by at least 3 makes a lone signature a third of the width: 174.43
                // points at the right on A4 portrait.
                float slot = (Right - Left) / Math.Max(n, 3);
                for (int i = 0; i < n; i++)
                {
                    // With two or more signatures, the width is split into n equal slots, and slot
                    // is not used.
                    float x = n == 1 ? Right - slot : Left + i * (Right - Left) / n;
                    float sw = n == 1 ? slot : (Right - Left) / n;
                    Line(x + sw * 0.12f, lineY, x + sw * 0.88f, lineY, 0.5f);
                    Text(Fit(R.Signatures[i] ?? string.Empty, sw - 4f, F - 1f, false), x + 2f, labelY, sw - 4f, F - 1f, false, 2);
                }
                // Moving Y to Bottom makes any later block start on a new page.
                Y = Bottom;
            }

            // ------------------------------------------------------------ templates
            public void Report()
            {
                NewPage();
                FullHeader();
                Table();
                Summary();
                FooterNote();
                Signatures();
            }

            /// <summary>
            /// Label and value pairs in a block of width w at x; a value wraps under itself, and a
            /// third entry makes it bold. Blank values are skipped. Returns the block's height.
            /// </summary>
            private float Pairs(float x, float w, List<string[]> pairs, float top)
            {
                float y = top, lw = 0;
                foreach (string[] p in pairs) lw = Math.Max(lw, Width(p[0], F, true));
                // The label column is as wide as the widest label plus 6, capped at 40% of the
                // block. Labels of skipped pairs still count toward that width.
                lw = Math.Min(lw + 6f, w * 0.4f);
                foreach (string[] p in pairs)
                {
                    if (Blank(p[1])) continue;
                    Text(Fit(p[0], lw - 4f, F, true), x, y + F * 0.93f, lw - 4f, F, true, 0);
                    List<string> vl = Wrap(p[1], w - lw, F, p.Length > 2);
                    // A value is limited to three lines, and the third ends in "..." when more was
                    // cut.
                    if (vl.Count > 3) { vl.RemoveRange(3, vl.Count - 3); vl[2] = Fit(vl[2] + "...", w - lw, F, p.Length > 2); }
                    foreach (string l in vl)
                    {
                        Text(l, x + lw, y + F * 0.93f, w - lw, F, p.Length > 2, 0);
                        y += Lh(F);
                    }
                }
                // The returned height lets Invoice place the two blocks side by side and continue
                // below the taller one.
                return y - top;
            }

            public void Invoice()
            {
                InvoiceDocInfo inv = R.Invoice;
                string title = Blank(inv.DocTitle) ? R.Title : inv.DocTitle;
                // The short title is set before NewPage, so every continuation page of the bill
                // shows the bill number.
                _shortTitle = title + (Blank(inv.No) ? string.Empty : " No. " + inv.No);
                NewPage();
                // The copy label sits 6 points above the top margin, right-aligned, so it does not
                // push the company block down.
                if (!Blank(inv.CopyLabel)) Text(Fit(inv.CopyLabel, Right - Left, 7.5f, true), Left, Top - 6f, Right - Left, 7.5f, true, 1);
                CompanyBlock();
                Y += 2f;
                Centered(title, F + 4f, true);
                if (inv.Cancelled)
                {
                    float s = F + 8f, tw = Width("CANCELLED", s, true) + 16f;
                    // The stamp box is the word's width plus 16 points, centred, and 1.4 times the
                    // stamp size tall. Its four sides are drawn as separate lines.
                    float bx = (Left + Right - tw) / 2f, by = Y + 2f, bh = s * 1.4f;
                    Line(bx, by, bx + tw, by, 1.5f); Line(bx + tw, by, bx + tw, by + bh, 1.5f);
                    Line(bx + tw, by + bh, bx, by + bh, 1.5f); Line(bx, by + bh, bx, by, 1.5f);
                    Text("CANCELLED", bx, by + s * 1.05f, tw, s, true, 2);
                    Y = by + bh + 2f;
                }
                Y += 4f;
                Line(Left, Y, Right, Y, 0.5f);
                Y += 4f;
                float half = (Right - Left) / 2f;
                var party = new List<string[]>
                {
                    new[] { (Blank(inv.PartyLabel) ? "Party" : inv.PartyLabel) + ":", inv.PartyName, "bold" },
                    new[] { "Address:", inv.PartyAddress }, new[] { "PAN:", inv.PartyPan }, new[] { "Mobile:", inv.PartyMobile }
                };
                var doc = new List<string[]>
                {
                    new[] { (title.ToUpperInvariant().Contains("NOTE") ? "Note No.:" : "Bill No.:"), inv.No, "bold" },
                    new[] { "Date:", Blank(inv.DateBS) ? null : inv.DateBS + " BS" }, new[] { "Date (AD):", inv.DateAD },
                    new[] { "Payment:", inv.Mode }, new[] { "Fiscal Year:", inv.Fy }
                };
                // Both blocks start at the same Y. The cursor then moves below the taller of the
                // two.
                float h = Math.Max(Pairs(Left, half - 8f, party, Y), Pairs(Left + half + 8f, half - 8f, doc, Y));
                Y += h + 6f;
                Table();
                Summary();
                if (!Blank(inv.Words)) Para("In words: " + inv.Words, Left, Right - Left, F, true, 0);
                if (!Blank(inv.Remarks)) Para("Remarks: " + inv.Remarks, Left, Right - Left, F - 1f, false, 0);
                FooterNote();
                Signatures();
            }

            public void Letter()
            {
                LetterInfo L = R.Letter;
                NewPage();
                CompanyBlock();
                Y += 2f;
                Line(Left, Y, Right, Y, 0.75f);
                Y += 10f;
                // The reference on the left and the date on the right share one baseline, each
                // fitted to half the width.
                float b = Y + F * 0.93f, half = (Right - Left) / 2f;
                Text(Fit("Ref: " + L.RefNo, half, F, false), Left, b, half, F, false, 0);
                Text(Fit("Date: " + L.DateBS + " BS", half, F, false), Left + half, b, half, F, false, 1);
                Y += Lh(F) * 2f;
                Para("To,", Left, Right - Left, F, false, 0);
                Para(L.PartyName, Left, Right - Left, F, true, 0);
                Para(L.PartyAddress, Left, Right - Left, F, false, 0);
                if (!Blank(L.PartyPan)) Para("PAN: " + L.PartyPan, Left, Right - Left, F, false, 0);
                Y += Lh(F);
                Para("Subject: Confirmation of account for the fiscal year " + L.FyName + " (" + L.PeriodText + ")", Left, Right - Left, F, true, 0);
                Y += Lh(F) / 2f;
                Para("Dear Sir / Madam,", Left, Right - Left, F, false, 0);
                Y += Lh(F) / 2f;
                Para("As per our books of account, your transactions with us for the period " + L.PeriodText + " are as follows:", Left, Right - Left, F, false, 0);
                Y += Lh(F) / 2f;
                float x = Left + 20f, w = Right - Left - 40f;
                for (int i = 0; i < L.Figures.Count; i++)
                {
                    string label = L.Figures[i].Key ?? string.Empty;
                    bool total = label.StartsWith("Total");
                    // A figure that follows a "Total" line gets half a line of extra space, which
                    // separates the groups.
                    if (i > 0 && (L.Figures[i - 1].Key ?? string.Empty).StartsWith("Total")) Y += Lh(F) / 2f;
                    Need(Lh(F) + 2f);
                    // Figures whose label starts with "Total" get a rule above, bold type and 2
                    // extra points below.
                    if (total) Line(x, Y, x + w, Y, 0.5f);
                    string amt = "Rs " + ReportData.Fmt(L.Figures[i].Value, ColKind.Number);
                    // The amount's width, plus 10 points, is reserved before the label is cut to
                    // fit the rest of the line.
                    float aw = Width(amt, F, total) + 10f;
                    b = Y + F * 0.93f + (total ? 1f : 0f);
                    Text(Fit(label, w - aw, F, total), x, b, w - aw, F, total, 0);
                    Text(amt, x, b, w, F, total, 1);
                    Y += Lh(F) + (total ? 2f : 0f);
                }
                Y += Lh(F) / 2f;
                Para("Balance as on " + L.BalanceDate + ": " + L.BalanceText, Left, Right - Left, F, true, 0);
                Y += Lh(F) / 2f;
                Para("Please check these figures with your books and confirm them by signing and returning a copy of this letter. "
                    + "If your books show a different balance, please send us a statement of your account so that the difference can be reconciled.",
                    Left, Right - Left, F, false, 0);
                Y += Lh(F) / 2f;
                Para("Thank you.", Left, Right - Left, F, false, 0);
                // The signatures close the letter near the bottom of the page. Finish adds no
                // footer to letters.
                Signatures();
            }
        }
    }
}

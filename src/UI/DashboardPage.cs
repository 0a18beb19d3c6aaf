/*
 * Builds and fills the dashboard: a banner, a row of quick-action tiles, a responsive grid of KPI
 * cards, a monthly bar chart and three data grids. The constructor only builds the empty layout;
 * RefreshData must be called to query totals, build new KpiCard objects into _cardList and bind
 * the chart and grids. LayoutCards places the cards from _cardList into _cards and resizes the
 * card row of _root. It runs forced after every refresh, and on body resize only when the column
 * count changes. Users without the "reports" permission get placeholder cards, a chart of zeros
 * and empty grids.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;
using System.Windows.Forms;
using Zenretra.Core;
using Zenretra.Reports;

namespace Zenretra.UI
{
    /* ================= DashboardPage ================= */
    public class DashboardPage : Page
    {
        /// <summary>
        /// Holds the KPI cards and is rebuilt by LayoutCards whenever the column count changes.
        /// </summary>
        private TableLayoutPanel _cards;
        /// <summary>
        /// Five fixed-height rows: banner, quick tiles, cards, chart with top customers, then
        /// recent bills with low stock.
        /// </summary>
        private TableLayoutPanel _root;
        private BarChart _chart;
        private DataGridView _recent, _low, _top;

        /// <summary>
        /// Cards made by the latest RefreshData; they stay here so LayoutCards can re-place them on
        /// resize without querying again.
        /// </summary>
        private readonly List<Control> _cardList = new List<Control>();
        /// <summary>
        /// Starts at 4 to match the column count _cards is created with.
        /// </summary>
        private int _cols = 4;

        private HeroBanner _hero;

        public DashboardPage() : base("Dashboard")
        {
            Body.AutoScroll = true;
            Padding = new Padding(Ui.S(20), Ui.S(16), Ui.S(20), Ui.S(12));

            // Column percentages add to 100; rows 3 and 4 pair a two-column box with a one-column
            // box on the right.
            _root = new TableLayoutPanel { Dock = DockStyle.Top, Height = Ui.S(1068), ColumnCount = 3, RowCount = 5, BackColor = Ui.Bg };
            _root.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 36f));
            _root.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 36f));
            _root.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 28f));
            _root.RowStyles.Add(new RowStyle(SizeType.Absolute, Ui.S(86)));
            _root.RowStyles.Add(new RowStyle(SizeType.Absolute, Ui.S(112)));
            _root.RowStyles.Add(new RowStyle(SizeType.Absolute, Ui.S(260)));
            _root.RowStyles.Add(new RowStyle(SizeType.Absolute, Ui.S(320)));
            _root.RowStyles.Add(new RowStyle(SizeType.Absolute, Ui.S(260)));

            _hero = new HeroBanner();
            _hero.Dock = DockStyle.Fill;
            _hero.Margin = new Padding(Ui.S(6), 0, Ui.S(6), Ui.S(10));
            _root.Controls.Add(_hero, 0, 0);
            _root.SetColumnSpan(_hero, 3);

            TableLayoutPanel qa = new TableLayoutPanel { Dock = DockStyle.Fill, ColumnCount = 8, RowCount = 1, BackColor = Ui.Bg, Margin = new Padding(0) };
            // Eight equal columns of 12.5% each.
            for (int i = 0; i < 8; i++) qa.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 12.5f));
            // Each tile's action navigates to a page and may then send it a key, through Quick.
            qa.Controls.Add(new QuickTile("New Sale",  "Alt + B", "\uE7BF", Color.FromArgb(59,130,246),  Color.FromArgb(96,165,250),  delegate { Quick("Sales Invoice", Keys.F5); }), 0, 0);
            qa.Controls.Add(new QuickTile("Purchase",  "Alt + P", "\uE719", Color.FromArgb(249,115,22),  Color.FromArgb(251,146,60),  delegate { Quick("Purchase Invoice", Keys.F5); }), 1, 0);
            qa.Controls.Add(new QuickTile("Receipt",   "Cash / Bank In", "\uE896", Color.FromArgb(16,185,129),  Color.FromArgb(52,211,153), delegate { Quick("Vouchers", Keys.F6); }), 2, 0);
            qa.Controls.Add(new QuickTile("Payment",   "Cash / Bank Out", "\uE898", Color.FromArgb(236,72,153), Color.FromArgb(244,114,182), delegate { Quick("Vouchers", Keys.F7); }), 3, 0);
            qa.Controls.Add(new QuickTile("Journal",   "Alt + V", "\uE70F", Color.FromArgb(139,92,246), Color.FromArgb(167,139,250), delegate { Quick("Vouchers", Keys.F5); }), 4, 0);
            qa.Controls.Add(new QuickTile("Party",     "Customer / Supplier", "\uE716", Color.FromArgb(20,184,166),  Color.FromArgb(45,212,191),  delegate { Quick("Parties", Keys.F5); }), 5, 0);
            qa.Controls.Add(new QuickTile("Product",   "Product Master", "\uE7B8", Color.FromArgb(34,197,94),  Color.FromArgb(74,222,128),  delegate { Quick("Products", Keys.F5); }), 6, 0);
            qa.Controls.Add(new QuickTile("Reports",   "Trial Balance", "\uE9D2", Color.FromArgb(51,65,85),   Color.FromArgb(71,85,105), delegate { Quick("Trial Balance", Keys.None); }), 7, 0);
            _root.Controls.Add(qa, 0, 1);
            _root.SetColumnSpan(qa, 3);

            // Stays empty until RefreshData adds cards and forces LayoutCards.
            _cards = new TableLayoutPanel { Dock = DockStyle.Fill, ColumnCount = 4, RowCount = 2, BackColor = Ui.Bg, Margin = new Padding(0) };
            // Not forced, so resizing rebuilds the grid only when the width crosses a column
            // threshold.
            this.Body.Resize += delegate { LayoutCards(false); };
            _root.Controls.Add(_cards, 0, 2);
            _root.SetColumnSpan(_cards, 3);

            _chart = new BarChart();
            Control chartBox = Box("Monthly Sales vs Purchase (BS months)", "\uE9D2", _chart, null, null, true);
            _root.Controls.Add(chartBox, 0, 3); _root.SetColumnSpan(chartBox, 2);

            _top = Ui.Grid();
            _root.Controls.Add(Box("Top Customers (FY)", "\uE734", _top, "View All", delegate { Quick("Sales Register", Keys.None); }), 2, 3);

            _recent = Ui.Grid();
            Control recentBox = Box("Recent Bills", "\uE82D", _recent, "View All", delegate { Quick("Sales Invoice", Keys.None); });
            _root.Controls.Add(recentBox, 0, 4); _root.SetColumnSpan(recentBox, 2);

            _low = Ui.Grid();
            _root.Controls.Add(Box("Low Stock Alert", "\uE7BA", _low, "View All", delegate { Quick("Low Stock", Keys.None); }), 2, 4);
            // RowIndex is -1 for header cells, so only data cells get the danger colour.
            _low.CellFormatting += delegate(object s, DataGridViewCellFormattingEventArgs e) { if (e.RowIndex >= 0) e.CellStyle.ForeColor = Ui.Danger; };

            Body.Controls.Add(_root);
        }

        /// <summary>
        /// Picks 4, 3 or 2 columns from the body width, places cards row by row and sizes the
        /// root's card row to match. For example, at a width between Ui.S(700) and Ui.S(1000) with
        /// 8 cards: cols = 3, rows = (8 + 2) / 3 = 3, so the row is 3 × Ui.S(142) high.
        /// </summary>
        private void LayoutCards(bool force)
        {
            int w = Body.ClientSize.Width;
            int cols = w >= Ui.S(1000) ? 4 : (w >= Ui.S(700) ? 3 : 2);
            // A forced call always rebuilds, because the card set itself may have changed while
            // the column count stayed the same.
            if (cols == _cols && !force) return;
            _cols = cols;
            // Ceiling division; zero cards give zero rows, and RowCount is then kept at 1.
            int rows = (_cardList.Count + cols - 1) / cols;
            _cards.SuspendLayout();
            _cards.Controls.Clear();
            _cards.ColumnStyles.Clear();
            _cards.RowStyles.Clear();
            _cards.ColumnCount = cols;
            _cards.RowCount = Math.Max(1, rows);
            for (int c = 0; c < cols; c++) _cards.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100f / cols));
            for (int r = 0; r < rows; r++) _cards.RowStyles.Add(new RowStyle(SizeType.Percent, 100f / Math.Max(1, rows)));
            for (int i = 0; i < _cardList.Count; i++) _cards.Controls.Add(_cardList[i], i % cols, i / cols);
            _cards.ResumeLayout();

            // At least two card rows' height is reserved, even for fewer cards.
            int h = Ui.S(142) * Math.Max(2, rows);
            _root.RowStyles[2].Height = h;
            // Swaps the constructor's Ui.S(260) card row for the new height and keeps the rest of
            // the fixed total.
            _root.Height = Ui.S(1068) - Ui.S(260) + h;
        }

        /// <summary>
        /// Does nothing when no main form instance exists; Keys.None means navigate only.
        /// </summary>
        private static void Quick(string page, Keys key)
        {
            MainForm mf = MainForm.Instance;
            if (mf == null) return;
            mf.Navigate(page);
            if (key != Keys.None) mf.PageKey(key);
        }

        /// <summary>
        /// Wraps a control in a card panel whose top padding of Ui.S(50) leaves room for a header
        /// drawn in Paint. The header has an icon and a title, and optionally a top-right link that
        /// calls onLink. band picks a gradient header instead of a divider line in the non-classic
        /// skin.
        /// </summary>
        private static Control Box(string title, string glyph, Control inner, string link, Action onLink, bool band = false)
        {
            Panel p = new Panel { Dock = DockStyle.Fill, BackColor = Ui.Card,
                Padding = new Padding(Ui.S(16), Ui.S(50), Ui.S(16), Ui.S(14)),
                Margin = new Padding(Ui.S(6)) };
            p.Paint += delegate(object s, PaintEventArgs e)
            {
                Graphics g = e.Graphics; g.Clear(Ui.Bg);
                Gfx.Card(g, new Rectangle(0, 0, p.Width, p.Height), Ui.S(14));
                Rectangle head = new Rectangle(1, 1, p.Width - 3, Ui.S(44));
                // The classic skin draws a title strip with white text; otherwise the header is
                // drawn on the card colour.
                if (Skin.Classic)
                {
                    Rectangle ct = new Rectangle(1, 1, p.Width - 2, Ui.S(38));
                    Skin.TitleStrip(g, ct);
                    Rectangle tb = new Rectangle(Ui.S(14), ct.Y + (ct.Height - Ui.S(24)) / 2, Ui.S(24), Ui.S(24));
                    Icons.Draw(g, glyph, string.Empty, tb, Color.White, 10.5f);
                    using (Font f = Ui.F(11f, FontStyle.Bold))
                        TextRenderer.DrawText(g, title, f, new Rectangle(Ui.S(44), ct.Y, p.Width - Ui.S(link != null ? 140 : 60), ct.Height),
                            Color.White, TextFormatFlags.SingleLine | TextFormatFlags.VerticalCenter | TextFormatFlags.EndEllipsis | TextFormatFlags.NoPrefix);
                }
                else
                {
                    if (band)
                    {
                        // The path is one radius taller than the header and then clipped to it, so
                        // only the top corners are rounded and the bottom edge stays square.
                        using (GraphicsPath hp = Gfx.Round(new RectangleF(head.X, head.Y, head.Width, head.Height + Ui.S(14)), Ui.S(14)))
                        using (LinearGradientBrush hb = new LinearGradientBrush(head, Color.FromArgb(226, 232, 255), Color.FromArgb(240, 228, 255), 0f))
                        {
                            g.SetClip(new Rectangle(head.X, head.Y, head.Width, head.Height));
                            g.FillPath(hb, hp);
                            g.ResetClip();
                        }
                    }
                    else using (Pen div = new Pen(Color.FromArgb(236, 239, 247))) g.DrawLine(div, Ui.S(14), head.Bottom, p.Width - Ui.S(14), head.Bottom);
                    Rectangle tb = new Rectangle(Ui.S(16), Ui.S(10), Ui.S(26), Ui.S(26));
                    Gfx.FillRound(g, tb, Ui.S(7), Gfx.Pill1, Gfx.Pill2, 45);
                    Icons.Draw(g, glyph, string.Empty, tb, Color.White, 10f);
                    using (Font f = Ui.F(11.5f, FontStyle.Bold))
                        TextRenderer.DrawText(g, title, f, new Rectangle(Ui.S(50), 0, p.Width - Ui.S(link != null ? 140 : 66), head.Height),
                            Ui.Text, TextFormatFlags.VerticalCenter | TextFormatFlags.EndEllipsis | TextFormatFlags.NoPrefix);
                }
            };
            // The painting depends on the width, so a resize repaints the whole panel.
            p.Resize += delegate(object s, EventArgs e)
            {
                p.Invalidate();
            };
            inner.Dock = DockStyle.Fill;
            p.Controls.Add(inner);
            // onLink is only hooked up here, so a null onLink is allowed when there is no link.
            if (link != null)
            {
                LinkLabel l = new LinkLabel { Text = link + "  \u2192", AutoSize = true, Font = Ui.F(9.5f, FontStyle.Regular),
                    LinkColor = Skin.Classic ? Color.White : Gfx.Pill1, ActiveLinkColor = Skin.Classic ? Color.FromArgb(253, 238, 189) : Gfx.Pill2, LinkBehavior = LinkBehavior.AlwaysUnderline, BackColor = (Skin.Classic ? Color.Transparent : Color.White), TabStop = false };
                l.LinkClicked += delegate { onLink(); };
                p.Controls.Add(l);
                // Keeps the link above the docked inner control.
                l.BringToFront();
                // Pins the link to the top-right corner again on each resize; its y-offset follows
                // the skin's header height.
                p.Resize += delegate { l.Location = new Point(p.Width - l.Width - Ui.S(18), Ui.S(Skin.Classic ? 11 : 14)); };
            }
            return p;
        }

        /// <summary>
        /// Ledgers without an entry in the balance map add nothing.
        /// </summary>
        private static double Sum(IEnumerable<LedgerInfo> ls, Dictionary<long, double> mv)
        {
            double t = 0; double v;
            foreach (LedgerInfo l in ls) if (mv.TryGetValue(l.Id, out v)) t += v;
            return t;
        }

        /// <summary>
        /// Net total of non-cancelled bills of one type minus its returns (type + "R") between two
        /// dates, with both ends included. For example, S bills of 10,000 and SR bills of 1,500
        /// give 8,500; no rows give 0 through COALESCE.
        /// </summary>
        private static double SumBills(string type, DateTime a, DateTime b)
        {
            return App.Db.ScalarDouble(
                "SELECT COALESCE(SUM(CASE WHEN inv_type=? THEN grand_total ELSE -grand_total END),0) FROM invoices WHERE inv_type IN (?,?) AND cancelled=0 AND inv_date BETWEEN ? AND ?",
                type, type, type + "R", App.D(a), App.D(b));
        }

        /// <summary>
        /// VAT on S and PR invoices is added and VAT on all other non-cancelled types is
        /// subtracted, so a positive result is labelled payable and a negative one credit.
        /// </summary>
        private static double Vat(DateTime a, DateTime b)
        {
            return App.Db.ScalarDouble(
                "SELECT COALESCE(SUM(CASE WHEN inv_type IN ('S','PR') THEN vat_amount ELSE -vat_amount END),0) FROM invoices WHERE cancelled=0 AND inv_date BETWEEN ? AND ?",
                App.D(a), App.D(b));
        }

        /// <summary>
        /// Returns a year-on-year label and sets dir to 1, -1 or 0. A previous value near zero
        /// gives "New this year", or "No change" when both are near zero. Otherwise pct = (cur −
        /// prev) / |prev| × 100; for example, 1200 against 1000 gives "↑ 20.0% vs last year".
        /// Dividing by |prev| keeps the sign of cur − prev when prev is negative. At 100% or more
        /// the label has no decimal place.
        /// </summary>
        private static string Trend(double cur, double prev, out int dir)
        {
            dir = 0;
            if (Math.Abs(prev) < 0.005)
            {
                if (Math.Abs(cur) < 0.005) return "No change";
                dir = 1;
                return "New this year";
            }
            double pct = (cur - prev) / Math.Abs(prev) * 100.0;
            if (Math.Abs(pct) < 0.05) return "No change";
            dir = pct > 0 ? 1 : -1;
            return (pct > 0 ? "\u2191 " : "\u2193 ") + Math.Abs(pct).ToString(Math.Abs(pct) >= 100 ? "0" : "0.0") + "% vs last year";
        }

        /// <summary>
        /// Rebuilds every figure for the session's fiscal year, then lays out the cards, the chart
        /// and the grids.
        /// </summary>
        public override void RefreshData()
        {
            FiscalYear fy = App.Session.Fy;

            string warn = string.Empty;
            // Errors are swallowed, so a failed check only leaves the warning blank and the page
            // still loads.
            try { List<string> stale = Accounting.StaleOpenings(); if (stale.Count > 0) warn = "Openings need repair: " + string.Join(", ", stale.ToArray()); }
            catch { }
            _hero.Set("Namaste, " + App.Session.FullName + "!", "Welcome to BRANOLIO", fy == null ? "No fiscal year" : "Fiscal Year: " + fy.Name,
                fy == null ? string.Empty : "(" + NepaliDate.ToBS(fy.Start) + " to " + NepaliDate.ToBS(fy.End) + ")" + (fy.Closed ? "  closed" : ""), warn);
            // The old cards are disposed before new ones are built; LayoutCards(true) later clears
            // and refills _cards.
            foreach (Control c in _cardList) c.Dispose();
            _cardList.Clear();

            long fyid = fy == null ? -1L : fy.Id;
            DateTime docFrom = fy != null ? fy.Start : DateTime.Today;
            // Year-to-date runs up to today when today falls in the year, and up to the year's end
            // otherwise.
            DateTime docTo = fy != null ? (fy.Contains(DateTime.Today) ? DateTime.Today : fy.End) : DateTime.Today;

            FiscalYear prevFy = null;
            // Finds the latest fiscal year that ends before the current one starts; it stays null
            // when there is no current year.
            foreach (FiscalYear f in FiscalYearService.All())
                if (fy != null && f.End < fy.Start && (prevFy == null || f.End > prevFy.End)) prevFy = f;
            DateTime prevFrom = prevFy != null ? prevFy.Start : docFrom.AddYears(-1);
            // The prior period spans the same number of days as the current one, so both are
            // compared over equal lengths.
            DateTime prevTo = prevFrom.AddDays((docTo - docFrom).TotalDays);

            DateTime asOf = docTo;
            // Balance cards compare against the same date one calendar year earlier.
            DateTime prevAsOf = docTo.AddYears(-1);

            double salesFy = SumBills("S", docFrom, docTo);
            double purFy = SumBills("P", docFrom, docTo);

            double salesPrevFy = SumBills("S", prevFrom, prevTo);
            double purPrevFy = SumBills("P", prevFrom, prevTo);

            List<LedgerInfo> ledgers = Accounting.Ledgers(true);

            // Cash & Bank, Receivables, Payables as of a day
            Func<DateTime, double[]> side = delegate(DateTime asOfDate)
            {
                Dictionary<long, double> actual = Accounting.BalancesAsOf(asOfDate);
                double cb = Sum(ledgers.Where(delegate(LedgerInfo l) { return l.GroupKey == "CASHG" || l.GroupKey == "BANKG"; }), actual);
                double recv = 0, pay = 0; double act;
                foreach (LedgerInfo l in ledgers.Where(delegate(LedgerInfo x) { return x.PartyId != null; }))
                {
                    double bal = actual.TryGetValue(l.Id, out act) ? act : 0;
                    if (bal > 0) recv += bal; else pay -= bal;
                }
                return new double[] { cb, recv, pay };
            };

            Func<DateTime, double> stockV = delegate(DateTime d2) { return StockService.TotalValue(d2, false); };

            double[] cur = side(asOf);
            double[] prv = side(prevAsOf);
            // lowStockCount receives the low-stock count used by the Stock Value card.
            int lowStockCount; double stockCur = StockService.TotalValue(null, false, out lowStockCount);
            double stockPrv = stockV(prevAsOf);

            double netCur = fy != null ? AccountReports.ComputePL(docFrom, docTo, null).NetProfit : 0;
            double netPrv = prevFy != null ? AccountReports.ComputePL(prevFrom, prevTo, null).NetProfit : 0;

            double vatBal = Vat(docFrom, docTo);
            double vatBalPrev = Vat(prevFrom, prevTo);

            // monthly buckets across the FY
            List<string> months = new List<string>();
            List<double> monthSales = new List<double>(), monthPur = new List<double>();
            List<double> spCash = new List<double>(), spRecv = new List<double>(), spPay = new List<double>();
            List<double> spStock = new List<double>(), spProfit = new List<double>();
            List<double> spVat = new List<double>();
            if (fy != null)
            {
                // Walks 12 Bikram Sambat months from the year's starting month, each bucket
                // running from day 1 to that month's last day.
                int by, bm, bd; NepaliDate.FromAD(fy.Start, out by, out bm, out bd);
                for (int i = 0; i < 12; i++)
                {
                    DateTime ms = NepaliDate.ToAD(by, bm, 1);
                    DateTime me = NepaliDate.ToAD(by, bm, NepaliDate.DaysInMonth(by, bm));
                    months.Add(NepaliDate.Months[bm - 1]);
                    monthSales.Add(SumBills("S", ms, me));
                    monthPur.Add(SumBills("P", ms, me));
                    // Sparkline points are added only for months that start by docTo, each
                    // measured at the month end or at docTo, whichever is earlier. Profit and VAT
                    // are cumulative from the year's start.
                    if (ms <= docTo)
                    {
                        DateTime r = me < docTo ? me : docTo;
                        double[] sdv = side(r);
                        spCash.Add(sdv[0]); spRecv.Add(sdv[1]); spPay.Add(sdv[2]);
                        spStock.Add(stockV(r));
                        spProfit.Add(AccountReports.ComputePL(docFrom, r, null).NetProfit);
                        spVat.Add(Vat(docFrom, r));
                    }
                    // Rolls month 12 over to month 1 of the next year.
                    bm++; if (bm > 12) { bm = 1; by++; }
                }
            }
            List<double> spSales = new List<double>();
            List<double> spPurchases = new List<double>();
            // Copies sales and purchase values for only as many months as the other sparklines
            // have, so all card sparklines have the same number of points.
            for (int i = 0; i < spCash.Count; i++) { spSales.Add(monthSales[i]); spPurchases.Add(monthPur[i]); }

            int dir;
            // Arguments are evaluated left to right, so Trend sets dir before dir is read in the
            // same call.
            _cardList.Add(new KpiCard("Sales (FY)", "Rs " + Ui.N(salesFy), Trend(salesFy, salesPrevFy, out dir), dir, Color.FromArgb(37, 99, 235), "\uE9D2", spSales));
            _cardList.Add(new KpiCard("Purchase (FY)", "Rs " + Ui.N(purFy), Trend(purFy, purPrevFy, out dir), dir, Color.FromArgb(249, 115, 22), "\uE719", spPurchases));
            _cardList.Add(new KpiCard(netCur >= 0 ? "Net Profit (FY to date)" : "Net Loss (FY to date)", "Rs " + Ui.N(Math.Abs(netCur)), Trend(netCur, netPrv, out dir), dir, Color.FromArgb(124, 58, 237), "\uE9D2", spProfit, netCur < 0));
            _cardList.Add(new KpiCard("Cash & Bank", "Rs " + Ui.N(cur[0]), Trend(cur[0], prv[0], out dir), dir, Color.FromArgb(16, 185, 129), "\uE825", spCash));
            _cardList.Add(new KpiCard("Receivables", "Rs " + Ui.N(cur[1]), Trend(cur[1], prv[1], out dir), dir, Color.FromArgb(34, 197, 94), "\uE896", spRecv));
            // The direction is negated, so a rise in payables shows as an unfavourable trend.
            _cardList.Add(new KpiCard("Payables", "Rs " + Ui.N(cur[2]), Trend(cur[2], prv[2], out dir), -dir, Color.FromArgb(236, 72, 153), "\uE898", spPay));
            // With any low-stock products, the trend text is replaced by their count, the
            // direction is forced to -1 and Trend is not called.
            _cardList.Add(new KpiCard("Stock Value", "Rs " + Ui.N(stockCur), lowStockCount > 0 ? lowStockCount + " product(s) low on stock" : Trend(stockCur, stockPrv, out dir), lowStockCount > 0 ? -1 : dir, Color.FromArgb(6, 182, 212), "\uE7B8", spStock));
            // Compares magnitudes, so a change between payable and credit is judged by size alone.
            if (App.VatNow)
                _cardList.Add(new KpiCard(vatBal >= 0 ? "VAT Payable (FY)" : "VAT Credit (FY)", "Rs " + Ui.N(Math.Abs(vatBal)), Trend(Math.Abs(vatBal), Math.Abs(vatBalPrev), out dir), dir, Color.FromArgb(139, 92, 246), "\uE8EF", spVat));
            // Figures are replaced by placeholder cards keeping each label, accent and glyph. The
            // chart keeps its month labels but gets zeros.
            if (!Perm.Has("reports"))
            {
                List<Control> masked = new List<Control>();
                foreach (Control c in _cardList)
                {
                    KpiCard kp = c as KpiCard; if (kp == null) continue;
                    // Cards that are not KpiCard are dropped from the masked list.
                    masked.Add(new KpiCard(kp.Label, "- - -", "Needs Reports permission", 0, kp.Accent, kp.Glyph));
                }
                _cardList.Clear();
                _cardList.AddRange(masked);
                monthSales = new List<double>(); monthPur = new List<double>();
                foreach (string m in months) { monthSales.Add(0); monthPur.Add(0); }
            }

            LayoutCards(true);

            _chart.SetData(months, monthSales, monthPur);
            if (!Perm.Has("reports"))
            {
                // Clears the grids and returns before any list query runs.
                _top.DataSource = null; _recent.DataSource = null; _low.DataSource = null;
                return;
            }

            // Top 8 customers of the year (party kind 'Normal') by sales minus sales returns.
            // Bills counts only S invoices.
            _top.DataSource = App.Db.Query(
                @"SELECT p.name AS Customer, SUM(CASE WHEN i.inv_type='S' THEN 1 ELSE 0 END) AS Bills, SUM(CASE WHEN i.inv_type='S' THEN i.grand_total ELSE -i.grand_total END) AS Amount FROM invoices i JOIN parties p ON p.id=i.party_id
                WHERE i.inv_type IN ('S','SR') AND i.fy_id=? AND i.cancelled=0 AND p.party_kind='Normal' GROUP BY p.id ORDER BY Amount DESC LIMIT 8", fyid);

            // The last 12 bills of the year, cancelled ones included and labelled "Cancelled". Any
            // type other than S, P or SR is shown as Purchase Return.
            DataTable rcv = App.Db.Query(
                @"SELECT i.inv_date AS AD, '' AS Miti, CASE WHEN i.cancelled=1 THEN 'Cancelled' WHEN i.inv_type='S' THEN 'Sales' WHEN i.inv_type='P' THEN 'Purchase' WHEN i.inv_type='SR' THEN 'Sales Return' ELSE 'Purchase Return' END AS Type, i.inv_no AS [Bill No], p.name AS Party, i.payment_mode AS Mode, i.grand_total AS Amount
                FROM invoices i JOIN parties p ON p.id=i.party_id WHERE i.fy_id=? ORDER BY i.inv_date DESC, i.id DESC LIMIT 12", fyid);
            // Fills the empty Miti column with the BS form of each AD date; the AD column is then
            // removed, so only the BS date is shown.
            foreach (DataRow row in rcv.Rows) row["Miti"] = NepaliDate.ToBS(row["AD"]);
            rcv.Columns.Remove("AD");
            _recent.DataSource = rcv;

            // Keeps at most the first 100 rows by removing from the end.
            DataTable low = StockService.LowStockNow();
            while (low.Rows.Count > 100) low.Rows.RemoveAt(low.Rows.Count - 1);
            _low.DataSource = low;
        }
    }
}

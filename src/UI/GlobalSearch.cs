/*
 * Turns typed text into a grouped list of search hits and shows them in a popup that the user
 * steers by keyboard or mouse. GlobalSearch.Find first matches page names and their alias
 * keywords, then, once the text has two or more characters, runs one capped query per data group
 * and wraps each row in a hit whose Open delegate performs the navigation. SearchPopup takes those
 * hits through SetHits, sizes itself to them, paints group headers and rows, and records each
 * painted row's rectangle so mouse positions map back to hit indexes. The popup never acts on its
 * own: picks, typed characters and Escape are raised as events for the host to handle.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;
using System.Windows.Forms;
using Zenretra.Core;

namespace Zenretra.UI
{
    // ═══════════════════════════════════════════════════════════════════
    // Modern search — the picker
    // One parameterized query per group; the result set is
    // capped per group, so this stays fast even with lakhs of invoices/vouchers/parties.
    // Start typing letters → voucher/invoice/party numbers, party names, product names
    // and codes, HS codes, cheque numbers, narrations, PAN/mobile/address.
    // ═══════════════════════════════════════════════════════════════════
    public static class GlobalSearch
    {
        /// <summary>
        /// Used as the LIMIT of every data-group query; page matches have their own cap of four in
        /// the loop below.
        /// </summary>
        const int PerGroup = 5;

        // q: what was typed. pages: searchable forms (internal names). glyphs: the menu's
        // own line-icons, so "Go to" hits show the same icons as the sidebar.
        public static List<SearchHit> Find(string q, IEnumerable<string> pages,
                                           Dictionary<string, string> glyphs)
        {
            // Hits are appended in group order (pages, parties, products, bills, vouchers,
            // ledgers, cheques), and the popup depends on that order because it draws a header
            // whenever the group changes from the previous hit.
            var hits = new List<SearchHit>();
            // Null becomes empty and surrounding spaces are dropped, so whitespace-only input
            // returns an empty list.
            q = (q ?? "").Trim();
            if (q.Length == 0) return hits;
            // Every Open delegate below captures this reference, so a hit acts on the main form
            // found at search time.
            var m = MainForm.Instance;          // find it once

            // ---------- 1) form names first, then menu entries / actions ----------
            string ql = q.ToLowerInvariant();
            // Counts page hits; the loop stops after the fourth so menu matches never crowd the
            // list.
            int pageHits = 0;
            foreach (var pg in pages)
            {
                // Aliases are already lower case, so for Sales Invoice the haystack is "sales
                // invoice bill billing sale sales new bill invoice".
                string hay = pg.ToLowerInvariant() + " " + (Alias.ContainsKey(pg) ? Alias[pg] : "");
                // A page matches when its name contains the text anywhere, or when any word of the
                // haystack starts with it: "bil" finds Sales Invoice through "bill", while "ill"
                // does not (no word starts with it) but does find Bill Book through its name.
                bool pageHit = pg.ToLowerInvariant().Contains(ql) || (" " + hay).Contains(" " + ql);
                if (!pageHit) continue;
                // Each delegate keeps its own copy of the page name to pass to Navigate.
                string pRef = pg;
                string gl;
                // Pages with no entry in glyphs fall back to one fixed default icon.
                hits.Add(new SearchHit { Group = "Go to", Title = pg, Detail = "Open page",
                    Glyph = glyphs.TryGetValue(pg, out gl) ? gl : "\uE80F",
                    Open = delegate { m.Navigate(pRef); } });
                if (++pageHits >= 4) break;
            }

            // ---------- 2) data groups (huge DBs: capped, parameterized) ----------
            if (q.Length < 2) return hits;       // menus only until 2 letters
            // The typed text is wrapped for a substring LIKE match and bound as a parameter; only
            // the PerGroup number is joined into the SQL text.
            string pat = "%" + q + "%";
            // Rights are read once: reports decides whether party, product and ledger hits open
            // reports, sales and purchase filter bills, and reports or vouchers gates the voucher
            // group.
            bool canReport = Perm.Has("reports"), canSales = Perm.Has("sales"), canPurchase = Perm.Has("purchase");

            // Parties (Normal only)
            var prs = App.Db.Query(
                @"SELECT id, name, party_type, COALESCE(pan,'') AS pan, COALESCE(mobile,'') AS mobile, COALESCE(address,'') AS address
                    FROM parties WHERE party_kind='Normal' AND (name LIKE ? OR pan LIKE ? OR mobile LIKE ?) ORDER BY active DESC, name LIMIT " + PerGroup, pat, pat, pat);
            // At most PerGroup parties, matched on name, PAN or mobile and listed active first,
            // then by name; the address is shown but not searched.
            foreach (DataRow r in prs.Rows)
            {
                // Copied into a per-row local so the Open delegate opens this row's party.
                long id = Convert.ToInt64(r["id"]);
                // Empty PAN, mobile or address parts are left out, so the detail never shows a
                // bare separator; the COALESCEs in the query turn NULLs into empty strings so
                // these casts hold.
                string det = (string)r["party_type"]
                    + ((string)r["pan"] != "" ? "  ·  PAN " + r["pan"] : "")
                    + ((string)r["mobile"] != "" ? "  ·  " + r["mobile"] : "")
                    + ((string)r["address"] != "" ? "  ·  " + r["address"] : "");
                // With reports rights the hit opens this party's statement and the detail says so;
                // without, it only opens the Parties page.
                hits.Add(new SearchHit { Group = "Parties", Title = (string)r["name"],
                    Detail = det + (canReport ? "   → Party Statement" : ""), Glyph = "\uE716",
                    Open = delegate { if (canReport) m.OpenPartyStatement(id); else m.Navigate("Parties"); } });
            }

            // Products (code, name, HS code)
            var prods = App.Db.Query(
                @"SELECT id, code, name, unit, sales_price, COALESCE(hs_code,'') AS hs FROM products
                    WHERE code LIKE ? OR name LIKE ? OR hs_code LIKE ? ORDER BY active DESC, name LIMIT " + PerGroup, pat, pat, pat);
            foreach (DataRow r in prods.Rows)
            {
                long id = Convert.ToInt64(r["id"]);
                // For code P01, unit Pcs and price 150 the detail reads "Code P01 · Pcs · Rate"
                // followed by Ui.N's form of 150, with an HS part only when an HS code exists.
                string det = "Code " + r["code"] + "  ·  " + r["unit"] + "  ·  Rate " + Ui.N(Convert.ToDouble(r["sales_price"]))
                    + ((string)r["hs"] != "" ? "  ·  HS " + r["hs"] : "");
                hits.Add(new SearchHit { Group = "Products", Title = (string)r["name"],
                    Detail = det + (canReport ? "   → Product Ledger" : ""), Glyph = "\uE7B8",
                    Open = delegate { if (canReport) m.OpenProductLedger(id); else m.Navigate("Products"); } });
            }

            // Invoices / credit notes / debit notes — invoice no or party name.
            // Invoice no matches first, then current FY, then newest.
            long curFy = App.Session.Fy != null ? App.Session.Fy.Id : -1;
            // Rows whose invoice number matches come before party-name-only matches, then rows of
            // the current fiscal year (none when curFy is -1 because no year is open), then newest
            // date and id; pat is bound a third time for the ORDER BY.
            var invs = App.Db.Query(
                @"SELECT i.id, i.inv_type, i.inv_no, i.inv_date, i.grand_total, p.name AS party, f.name AS fy FROM invoices i
                    JOIN parties p ON p.id=i.party_id JOIN fiscal_years f ON f.id=i.fy_id
                    WHERE (i.inv_no LIKE ? OR p.name LIKE ?) ORDER BY (i.inv_no LIKE ?) DESC, (i.fy_id=?) DESC, i.inv_date DESC, i.id DESC LIMIT " + PerGroup, pat, pat, pat, curFy);
            foreach (DataRow r in invs.Rows)
            {
                long id = Convert.ToInt64(r["id"]);
                string invType = (string)r["inv_type"];
                bool sale = (invType == "S" || invType == "SR");
                // S and SR count as sales and every other type as purchase; since rows are dropped
                // after the query, this group can show fewer than PerGroup bills.
                if ((sale && !canSales) || (!sale && !canPurchase)) continue;
                string det = InvoiceService.TypeName(invType)
                    + (invType == "SR" ? " (credit note)" : (invType == "PR" ? " (debit note)" : ""))
                    + "  ·  " + NepaliDate.ToBS(r["inv_date"]) + "  ·  " + r["party"] + "  ·  Rs " + Ui.N(Convert.ToDouble(r["grand_total"]))
                    + "  ·  FY " + r["fy"];
                // Both return types share one icon; otherwise sales and purchases each get their
                // own.
                string gly = (invType == "SR" || invType == "PR") ? "\uE7A7" : (sale ? "\uE7BF" : "\uE719");
                // The invoice view is opened first and the current page refreshed afterwards.
                hits.Add(new SearchHit { Group = "Bills & Returns", Title = (string)r["inv_no"], Detail = det, Glyph = gly,
                    Open = delegate { ReportView.OpenInvoice(m, id); m.RefreshCurrent(); } });
            }

            // Vouchers (Journal / Receipt / Payment / Contra — not those generated from invoices)
            if (Perm.Has("vouchers") || canReport)
            {
                // invoice_id IS NULL leaves out vouchers posted by invoices, which are reached
                // through Bills & Returns; the rest come current fiscal year first, then newest.
                var vch = App.Db.Query(
                    @"SELECT v.id, v.v_type, v.v_no, v.v_date, COALESCE(v.narration,'') AS narr, f.name AS fy FROM vouchers v JOIN fiscal_years f ON f.id=v.fy_id
                        WHERE v.invoice_id IS NULL AND (v.v_no LIKE ? OR v.narration LIKE ?) ORDER BY (v.fy_id=?) DESC, v.v_date DESC, v.id DESC LIMIT " + PerGroup, pat, pat, curFy);
                foreach (DataRow r in vch.Rows)
                {
                    long id = Convert.ToInt64(r["id"]);
                    // Known codes become words through VType; any other code is shown as stored.
                    string typ = VType((string)r["v_type"]);
                    string det = typ + "  ·  " + NepaliDate.ToBS(r["v_date"])
                        + ((string)r["narr"] != "" ? "  ·  " + r["narr"] : "") + "  ·  FY " + r["fy"];
                    hits.Add(new SearchHit { Group = "Vouchers", Title = (string)r["v_no"], Detail = det, Glyph = "\uE70F",
                        Open = delegate { ReportView.OpenVoucher(m, id); m.RefreshCurrent(); } });
                }
            }

            // Ledgers (only those not tied to a party — party ledgers live in their party)
            if (canReport)
            {
                // Shown only with reports rights because each hit opens a ledger report; ledgers
                // linked to a party are excluded.
                var lds = App.Db.Query(
                    @"SELECT l.id, l.name, g.name AS grp FROM ledgers l JOIN account_groups g ON g.id=l.group_id
                        WHERE l.party_id IS NULL AND l.name LIKE ? ORDER BY l.active DESC, l.name LIMIT " + PerGroup, pat);
                foreach (DataRow r in lds.Rows)
                {
                    long id = Convert.ToInt64(r["id"]);
                    hits.Add(new SearchHit { Group = "Ledgers", Title = (string)r["name"],
                        Detail = "Group: " + r["grp"] + "   → Ledger report", Glyph = "\uE9D5",
                        Open = delegate { m.OpenLedger(id); } });
                }
            }

            // Cheques (by cheque number)
            var chq = App.Db.Query(
                @"SELECT c.cheque_no, c.direction, c.cheque_date, c.amount, c.status, l.name AS party FROM cheques c JOIN ledgers l ON l.id=c.party_ledger_id
                    WHERE c.cheque_no <> '' AND c.cheque_no LIKE ? ORDER BY c.cheque_date DESC LIMIT " + PerGroup, pat);
            // Cheques have no rights check, and every hit opens the register page rather than one
            // cheque, so no id is fetched; direction R reads as received, any other value as
            // issued.
            foreach (DataRow r in chq.Rows)
            {
                string det = ((string)r["direction"] == "R" ? "Received from " : "Issued to ") + r["party"]
                    + "  ·  " + NepaliDate.ToBS(r["cheque_date"]) + "  ·  Rs " + Ui.N(Convert.ToDouble(r["amount"]))
                    + "  ·  " + r["status"];
                hits.Add(new SearchHit { Group = "Cheques", Title = "Cheque " + r["cheque_no"], Detail = det + "   → Cheque Register",
                    Glyph = "\uE8C7", Open = delegate { m.Navigate("Cheque Register"); } });
            }

            return hits;
        }

        // long voucher-type codes for display
        static string VType(string t)
        {
            // Unknown codes pass through unchanged, so an unlisted voucher type still shows its
            // raw code.
            switch (t) { case "JV": return "Journal"; case "RV": return "Receipt"; case "PV": return "Payment"; case "CV": return "Contra"; default: return t; }
        }

        // Extra keywords per title — word-prefix matched against what was typed (type "bill" → Sales Invoice).
        static readonly Dictionary<string, string> Alias = new Dictionary<string, string>
        {
            {"Dashboard","home"},
            {"Sales Invoice","bill billing sale sales new bill invoice"}, {"Purchase Invoice","purchase bill buy"},
            {"Sales Return","return sales return credit note cn goods returned refund"}, {"Purchase Return","return purchase return debit note dn goods returned"},
            {"Vouchers","journal receipt payment contra jv rv pv cv voucher entry"}, {"Cheque Register","cheque check pdc"},
            {"Parties","party customer supplier debtor creditor client vendor"}, {"Products","product item stock master inventory"},
            {"Chart of Accounts","coa ledger account head group"}, {"Opening Balances","opening"}, {"Fiscal Years","fiscal year fy year end closing"},
            {"Sales Register","sales book bikri khata sales report"}, {"Purchase Register","purchase book kharid khata purchase report"},
            {"Party Statement","statement party ledger account statement"}, {"Ledger","ledger account report"},
            {"Stock Summary","stock inventory closing stock"}, {"Product Ledger","item ledger product movement stock ledger"}, {"Low Stock","minimum reorder low stock"},
            {"Batch-wise Stock","batch"}, {"Expiry Report","expiry expire"},
            {"Annex 13","annex vat return ird"}, {"Trial Balance","tb trial"}, {"Profit & Loss","pl p&l profit loss income statement"},
            {"Balance Sheet","bs balance sheet financial position"},
            {"Backup & Restore","backup restore"}, {"Audit Trail","audit trail log edit log activity history who changed integrity"}, {"Bill Book","bill book materialized view ird print count"},
            {"Users & Roles","user role password"}, {"Settings","setting preferences option company"},
            {"License & Updates","license licence update key"}, {"Calendar","calendar reminder"}
        };
    }

    // ---------- the picker itself: a borderless popup window ----------
    // A real Form (not a drawn panel), so nothing on the page can paint over it.
    // It is shown without activation; keys (typed letters, Enter, arrows, Esc)
    // are passed on through events.
    public class SearchPopup : Form
    {
        /// <summary>
        /// Raised on Enter when a hit is selected, or on a click over a drawn row; what happens
        /// next is up to the host.
        /// </summary>
        public event Action<SearchHit> Picked;
        /// <summary>
        /// Backspace arrives from KeyDown as '\b'; printable characters come from KeyPress.
        /// </summary>
        public event Action<char> TypedChar;           // letter/Backspace
        public event Action Escape;

        List<SearchHit> _hits = new List<SearchHit>();
        /// <summary>
        /// _sel is the keyboard selection and _hover the row under the mouse, -1 meaning none; only
        /// _sel is used by Enter.
        /// </summary>
        int _sel = -1;
        int _hover = -1;
        string _q = "";
        /// <summary>
        /// Rebuilt on every paint, so it lists only rows actually drawn; a row cut off by the
        /// height cap cannot be clicked.
        /// </summary>
        readonly List<KeyValuePair<Rectangle, int>> _rows = new List<KeyValuePair<Rectangle, int>>();  // rect → hit index

        public SearchPopup()
        {
            // With Manual start position the caller sets Location before showing.
            FormBorderStyle = FormBorderStyle.None;
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.Manual;
            BackColor = Color.White;
            Font = Ui.Body;
            // Double buffering keeps the frequent hover and selection repaints from flickering.
            DoubleBuffered = true;
            TopMost = false;

            MouseMove += delegate(object s, MouseEventArgs e)
            {
                // Repaints only when the hovered row changes, not on every mouse move.
                int h = HitAt(e.Location);
                if (h != _hover) { _hover = h; Invalidate(); }
                Cursor = h < 0 ? Cursors.Default : Cursors.Hand;
            };
            MouseLeave += delegate(object s, EventArgs e) { _hover = -1; Invalidate(); };
            MouseClick += delegate(object s, MouseEventArgs e)
            {
                int h = HitAt(e.Location);
                // A click raises Picked directly and leaves the keyboard selection unchanged.
                if (h >= 0 && Picked != null) Picked(_hits[h]);
            };

            // forwarded keys
            KeyPreview = true;
            // KeyPreview lets the form see keys before any child control; arrows move the
            // selection here, while Escape and Backspace are handed to the host.
            KeyDown += delegate(object s, KeyEventArgs e)
            {
                if (e.KeyCode == Keys.Down) { MoveSel(1); e.Handled = true; return; }
                if (e.KeyCode == Keys.Up) { MoveSel(-1); e.Handled = true; return; }
                if (e.KeyCode == Keys.Enter)
                {
                    e.Handled = true;
                    // Enter with no hits does nothing but is still marked handled.
                    if (Selected != null && Picked != null) { Picked(Selected); }
                    return;
                }
                if (e.KeyCode == Keys.Escape) { e.Handled = true; if (Escape != null) Escape(); return; }
                if (e.KeyCode == Keys.Back) { e.Handled = true; if (TypedChar != null) TypedChar('\b'); return; }
            };
            KeyPress += delegate(object s, KeyPressEventArgs e)
            {
                // Control characters, including Enter, Escape and Backspace, are skipped because
                // KeyDown already handled them, so each key reaches the host once.
                if (!char.IsControl(e.KeyChar) && TypedChar != null) { e.Handled = true; TypedChar(e.KeyChar); }
            };
        }

        // never take focus when shown
        protected override bool ShowWithoutActivation { get { return true; } }

        /// <summary>
        /// Maps a point to a hit index using the rectangles saved during the last paint; returns -1
        /// over a header, the footer or empty space.
        /// </summary>
        int HitAt(Point p)
        {
            foreach (var kv in _rows) if (kv.Key.Contains(p)) return kv.Value;
            return -1;
        }

        /// <summary>
        /// Null when there are no hits, so callers check it before use.
        /// </summary>
        public SearchHit Selected { get { return (_sel >= 0 && _sel < _hits.Count) ? _hits[_sel] : null; } }
        public int Count { get { return _hits.Count; } }

        public void SetHits(string q, List<SearchHit> hits, int width)
        {
            // New hits select the first hit and clear hover.
            _q = q; _hits = hits; _sel = hits.Count > 0 ? 0 : -1; _hover = -1;
            int groups = hits.Select(delegate(SearchHit h) { return h.Group; }).Distinct().Count();
            // Height is 12 padding, 28 per group header, 46 per row and 32 for the footer, all
            // scaled: 2 groups with 5 hits give 12 + 56 + 230 + 32 = 330; no hits give a fixed 64
            // for the message.
            int popupHeight = hits.Count == 0 ? Ui.S(8 + 56) : (Ui.S(12) + groups * Ui.S(28) + hits.Count * Ui.S(46) + Ui.S(32));
            // Content past the 560 cap is cut off while painting, not scrolled.
            Size = new Size(width, Math.Min(popupHeight, Ui.S(560)));
            Invalidate();
        }

        public void MoveSel(int d)
        {
            if (_hits.Count == 0) return;
            // Wraps both ways: with 5 hits, Down from 4 gives (4+1+5)%5 = 0 and Up from 0 gives
            // (0-1+5)%5 = 4; adding Count keeps the value non-negative.
            _sel = (_sel + d + _hits.Count) % _hits.Count;
            Invalidate();
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            Graphics g = e.Graphics;
            g.SmoothingMode = SmoothingMode.AntiAlias;
            // Cleared first so mouse lookups match only what this paint draws.
            _rows.Clear();
            using (Pen box = new Pen(Color.FromArgb(214, 220, 238)))
                g.DrawRectangle(box, 0, 0, Width - 1, Height - 1);

            // With no hits, a hint is shown below two characters, otherwise a nothing-found
            // message quoting the text.
            if (_hits.Count == 0)
            {
                using (Font f = Ui.F(10f))
                TextRenderer.DrawText(g, _q.Length < 2 ? "Type at least 2 letters ..." : ("Nothing found for \"" + _q + "\""), f,
                    new Rectangle(Ui.S(16), 0, Width - Ui.S(32), Height), Ui.Muted,
                    TextFormatFlags.EndEllipsis | TextFormatFlags.NoPrefix | TextFormatFlags.VerticalCenter);
                return;
            }

            int y = Ui.S(6);
            // Rows stop once y reaches the top of the 28-high footer, which is drawn last.
            int limit = Height - Ui.S(28);    // footer height
            string lastGroup = null;
            for (int i = 0; i < _hits.Count; i++)
            {
                if (y >= limit) break;
                SearchHit h = _hits[i];
                // Hits must arrive grouped: a header is drawn whenever Group differs from the
                // previous hit, so a split group would get two headers.
                if (h.Group != lastGroup)
                {
                    lastGroup = h.Group;
                    using (Font f = Ui.F(8.5f, FontStyle.Bold))
                    TextRenderer.DrawText(g, lastGroup.ToUpperInvariant(), f, new Point(Ui.S(16), y + Ui.S(8)), Color.FromArgb(120, 130, 170), TextFormatFlags.NoPrefix);
                    y += Ui.S(28);
                }
                // row background
                Rectangle r = new Rectangle(Ui.S(6), y, Width - Ui.S(12), Ui.S(44));
                // When selection and hover fall on the same row, the selection colour wins.
                if (i == _sel || i == _hover)
                    Gfx.FillRound(g, r, Ui.S(8), i == _sel ? Color.FromArgb(235, 238, 255) : Color.FromArgb(246, 247, 252));
                if (i == _sel)
                    using (LinearGradientBrush bar = new LinearGradientBrush(new Rectangle(r.X, r.Y, Ui.S(3), r.Height + 1),
                        Gfx.Pill1, Gfx.Pill2, 90f))
                        g.FillRectangle(bar, r.X, r.Y + Ui.S(8), Ui.S(3), r.Height - Ui.S(16));

                // group glyph in a soft box
                Rectangle gb = new Rectangle(r.X + Ui.S(10), r.Y + Ui.S(8), Ui.S(28), Ui.S(28));
                Gfx.FillRound(g, gb, Ui.S(8), Color.FromArgb(238, 241, 255));
                Icons.Draw(g, h.Glyph, h.Group.Substring(0, 1), gb, Gfx.Pill1, 10.5f);

                using (Font f1 = Ui.F(10f, FontStyle.Bold))
                TextRenderer.DrawText(g, h.Title, f1, new Rectangle(r.X + Ui.S(48), r.Y + Ui.S(4), r.Width - Ui.S(56), Ui.S(20)),
                    Ui.Text, TextFormatFlags.EndEllipsis | TextFormatFlags.NoPrefix);
                using (Font f2 = Ui.F(8.5f))
                TextRenderer.DrawText(g, h.Detail, f2, new Rectangle(r.X + Ui.S(48), r.Y + Ui.S(23), r.Width - Ui.S(56), Ui.S(18)),
                    Ui.Muted, TextFormatFlags.EndEllipsis | TextFormatFlags.NoPrefix);

                // Only rows that were drawn are registered for mouse lookup.
                _rows.Add(new KeyValuePair<Rectangle, int>(r, i));
                y += Ui.S(46);
            }

            // footer
            using (Pen sep = new Pen(Color.FromArgb(236, 239, 247)))
                g.DrawLine(sep, 0, Height - Ui.S(28), Width, Height - Ui.S(28));
            // The key hint sits in the bottom 28 scaled pixels kept free by limit.
            using (Font f = Ui.F(8.5f))
            TextRenderer.DrawText(g, "↑ ↓  move      Enter  open      Esc  close", f,
                new Rectangle(Ui.S(16), Height - Ui.S(28), Width, Ui.S(28)), Ui.Muted, TextFormatFlags.NoPrefix | TextFormatFlags.VerticalCenter);
        }
    }
}

/*
 * Builds the printable accounting reports as ReportData objects: columns, typed rows, info lines
 * and footer notes. Each public method queries the database or the shared Accounting helpers for
 * one report, then lays out its rows. The party statement shows a running balance, the Annex 13
 * and confirmation figures are net of returns, and Ledger keeps a running balance too.
 * TrialBalance and BalanceSheet share Context and Balances, which treat balance-sheet ledgers as
 * cumulative and income and expense ledgers as movement within the year. BalanceSheet also calls
 * ComputePL with no report to get the current net profit, so any change to the profit arithmetic
 * moves both reports.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Zenretra.Core;

namespace Zenretra.Reports
{
    public static class AccountReports
    {
        /// <summary>
        /// Every date shown in the reports passes through NepaliDate.ToBS; the ledger and party
        /// rows call it directly on the raw database value.
        /// </summary>
        private static string BS(DateTime d)
        {
            return NepaliDate.ToBS(d);
        }

        // ---------- Ledger ----------
        public static ReportData Ledger(long ledgerId, DateTime from, DateTime to, string fyText)
        {
            // First throws InvalidOperationException when no ledger has this id, so callers must
            // pass an existing ledger.
            LedgerInfo li = Accounting.Ledgers(true).First(x => x.Id == ledgerId);
            ReportData r = new ReportData { Title = "Ledger: " + li.Name, FiscalYear = fyText, Landscape = true };
            r.InfoLines.Add("Group: " + li.GroupName + "     " + ReportData.Period(from, to));
            r.Columns.Add(new ReportColumn("Miti (BS)", 0.9f, ColKind.Text));
            r.Columns.Add(new ReportColumn("Voucher", 1f, ColKind.Text));
            r.Columns.Add(new ReportColumn("Type", 0.75f, ColKind.Text));
            r.Columns.Add(new ReportColumn("Particulars", 3f, ColKind.Text));
            r.Columns.Add(new ReportColumn("Debit", 1.1f, ColKind.Number));
            r.Columns.Add(new ReportColumn("Credit", 1.1f, ColKind.Number));
            r.Columns.Add(new ReportColumn("Balance", 1.3f, ColKind.Text));

            // A positive balance means net debit. It goes into the Debit cell when positive and,
            // negated, into the Credit cell when negative, so a zero opening leaves both cells
            // empty.
            double opening = Accounting.OpeningBalance(li, from);
            r.Rows.Add(new ReportRow(RowKind.Subtotal, "Opening Balance", null, null, null,
                                     opening > 0 ? (object)opening : null, opening < 0 ? (object)-opening : null,
                                     Accounting.DrCr(opening)));
            // The "other" column lists the distinct names of every other ledger in the same
            // voucher, as the contra side for Particulars. Ordering by date, voucher id and line
            // id makes the running balance below follow posting order.
            DataTable dt = App.Db.Query(
                @"SELECT v.id, v.v_date, v.v_no, v.v_type, v.narration, vl.dr, vl.cr, vl.narration AS lnarr,
                    (SELECT GROUP_CONCAT(DISTINCT l2.name) FROM voucher_lines x JOIN ledgers l2 ON l2.id=x.ledger_id WHERE x.voucher_id=v.id AND x.ledger_id<>vl.ledger_id) AS other
                FROM voucher_lines vl JOIN vouchers v ON v.id=vl.voucher_id
                WHERE vl.ledger_id=? AND v.v_date BETWEEN ? AND ? ORDER BY v.v_date, v.id, vl.id", ledgerId, from, to);
            double td = 0, tc = 0;
            foreach (DataRow dr in dt.Rows)
            {
                double d = Convert.ToDouble(dr["dr"]), c = Convert.ToDouble(dr["cr"]);
                // The opening value is reused as the running balance. For example, opening 1,000
                // Dr, then a debit of 500 and a credit of 2,000 gives -500, which DrCr shows as a
                // credit balance.
                opening += d - c; td += d; tc += c;
                string particulars = dr["other"] is DBNull ? "" : (string)dr["other"];
                // The voucher narration is appended after the contra ledger names with " - ", or
                // stands alone when the voucher has no other ledgers.
                if (!(dr["narration"] is DBNull) && (string)dr["narration"] != "") particulars += (particulars == "" ? "" : " - ") + dr["narration"];
                r.Rows.Add(new ReportRow(RowKind.Normal, NepaliDate.ToBS(dr["v_date"]), dr["v_no"], Voucher.TypeName((string)dr["v_type"]),
                                         particulars, d > 0 ? (object)d : null, c > 0 ? (object)c : null, Accounting.DrCr(opening)).WithTag(dr["id"]));
            }
            // Totals are rounded to two places only here; the per-row amounts are shown as read.
            r.Rows.Add(new ReportRow(RowKind.Subtotal, "Total transactions (" + dt.Rows.Count + ")", null, null, null,
                                     App.R2(td), App.R2(tc), null));
            // The closing balance is the running balance after the last row. With no transactions
            // it equals the opening balance.
            r.Rows.Add(new ReportRow(RowKind.Total, "Closing Balance", null, null, null, null, null, Accounting.DrCr(opening)));
            return r;
        }

        // ---------- Party statement ----------
        public static ReportData PartyStatement(long partyId, DateTime from, DateTime to, string fyText)
        {
            DataRow p = PartyService.Get(partyId);
            // The party is reached through its own ledger; the opening balance and all rows come
            // from that ledger's voucher lines.
            long lid = Accounting.PartyLedger(App.Db, partyId);
            LedgerInfo li = Accounting.Ledgers(true).First(x => x.Id == lid);
            ReportData r = new ReportData { Title = "Party Statement: " + p["name"], FiscalYear = fyText, Landscape = true };
            // The PAN part is left out entirely when PAN is null or empty, so the line then starts
            // with the address.
            r.InfoLines.Add((p["pan"] is DBNull || (string)p["pan"] == "" ? "" : "PAN: " + p["pan"] + "     ") +
                            (p["address"] as string ?? "") + "     " + ReportData.Period(from, to));
            r.Columns.Add(new ReportColumn("Miti (BS)", 0.85f, ColKind.Text));
            r.Columns.Add(new ReportColumn("Bill / Voucher", 1f, ColKind.Text));
            r.Columns.Add(new ReportColumn("Type", 0.75f, ColKind.Text));
            r.Columns.Add(new ReportColumn("Particulars", 2f, ColKind.Text));
            r.Columns.Add(new ReportColumn("Taxable", 1f, ColKind.Number));
            r.Columns.Add(new ReportColumn("VAT", 0.85f, ColKind.Number));
            r.Columns.Add(new ReportColumn("Debit", 1.05f, ColKind.Number));
            r.Columns.Add(new ReportColumn("Credit", 1.05f, ColKind.Number));
            r.Columns.Add(new ReportColumn("Balance", 1.2f, ColKind.Text));

            double opening = Accounting.OpeningBalance(li, from);
            r.Rows.Add(new ReportRow(RowKind.Subtotal, "Opening Balance", null, null, null, null, null,
                                     opening > 0 ? (object)opening : null, opening < 0 ? (object)-opening : null, Accounting.DrCr(opening)));
            // The invoice join is a LEFT JOIN, so vouchers without an invoice still appear with
            // null invoice columns. first_line is the smallest line id of this party ledger within
            // the voucher, which marks the one line that may carry the bill figures.
            DataTable dt = App.Db.Query(
                @"SELECT v.id, v.v_date, v.v_no, v.v_type, v.is_opening, v.narration, vl.dr, vl.cr, vl.narration AS lnarr,
                    i.inv_no, i.inv_type, i.is_import, i.taxable_amount, i.vat_amount, i.discount, i.payment_mode,
                    COALESCE((SELECT o.inv_no FROM invoices o WHERE o.id=i.ref_invoice_id),'') AS ref_no,
                    (SELECT MIN(x.id) FROM voucher_lines x WHERE x.voucher_id=v.id AND x.ledger_id=vl.ledger_id) AS first_line, vl.id AS line_id
                FROM voucher_lines vl JOIN vouchers v ON v.id=vl.voucher_id LEFT JOIN invoices i ON i.id=v.invoice_id
                WHERE vl.ledger_id=? AND v.v_date BETWEEN ? AND ? ORDER BY v.v_date, v.id, vl.id", lid, from, to);
            double td = 0, tc = 0, tt = 0, tv = 0, tdisc = 0;
            int bills = 0;
            foreach (DataRow dr in dt.Rows)
            {
                double d = Convert.ToDouble(dr["dr"]), c = Convert.ToDouble(dr["cr"]);
                opening += d - c; td += d; tc += c;
                bool hasInv = !(dr["inv_no"] is DBNull);
                // Only the first party line of an invoice voucher is the bill row. Any further
                // lines for the same party in that voucher are treated as payments or refunds
                // against the bill, so taxable and VAT amounts are never counted twice.
                bool isBillRow = hasInv && Convert.ToInt64(dr["first_line"]) == Convert.ToInt64(dr["line_id"]);
                string type, no, particulars; object tx = null, vt = null;
                if (hasInv)
                {
                    string it = (string)dr["inv_type"]; bool sale = it == "S";
                    type = InvoiceService.TypeName(it); no = (string)dr["inv_no"];
                    // Returns show their taxable and VAT amounts as negatives on the bill row and
                    // reduce the taxable and VAT totals. They are not counted in bills, so they
                    // fall under "other entries" in the total row.
                    if (it == "SR" || it == "PR")
                    {
                        if (isBillRow)
                        {
                            tx = -Convert.ToDouble(dr["taxable_amount"]); vt = -Convert.ToDouble(dr["vat_amount"]);
                            tt += (double)tx; tv += (double)vt;
                            particulars = (it == "SR" ? "Credit note - goods returned (bill " : "Debit note - goods returned (bill ") + dr["ref_no"] + ")";
                        }
                        else particulars = (it == "SR" ? "Refund paid (" : "Refund received (") + dr["payment_mode"] + ")";
                    }
                    else if (isBillRow)
                    {
                        bills++;
                        tx = Convert.ToDouble(dr["taxable_amount"]);
                        // For imports the VAT cell stays empty and adds nothing to the VAT total;
                        // only the goods value is shown.
                        if (Convert.ToInt64(dr["is_import"]) == 0) vt = Convert.ToDouble(dr["vat_amount"]);
                        tt += (double)tx; if (vt != null) tv += (double)vt;
                        // Discount is summed only on bill rows of sales and purchases, not on
                        // returns, and feeds the footer note.
                        tdisc += Convert.ToDouble(dr["discount"]);
                        particulars = (sale ? "Sales bill" : "Purchase bill") +
                                      (Convert.ToDouble(dr["discount"]) > 0 ? " (discount " + Convert.ToDouble(dr["discount"]).ToString("#,##0.00") + ")" : "") +
                                      (Convert.ToInt64(dr["is_import"]) == 1 ? " - import, goods value" : "");
                    }
                    else particulars = (sale ? "Received against bill (" : "Paid against bill (") + dr["payment_mode"] + ")";
                }
                else
                {
                    // Non-invoice vouchers flagged is_opening show the type "Opening" instead of
                    // the voucher type name.
                    type = Convert.ToInt64(dr["is_opening"]) == 1 ? "Opening" : Voucher.TypeName((string)dr["v_type"]);
                    no = (string)dr["v_no"];
                    particulars = (dr["narration"] as string ?? "") + (dr["lnarr"] is DBNull || (string)dr["lnarr"] == "" ? "" : " - " + dr["lnarr"]);
                }
                r.Rows.Add(new ReportRow(RowKind.Normal, NepaliDate.ToBS(dr["v_date"]), no, type, particulars, tx, vt,
                                         d > 0 ? (object)d : null, c > 0 ? (object)c : null, Accounting.DrCr(opening)).WithTag(dr["id"]));
            }
            // Everything that is not a normal bill counts as an other entry. For example, 3 bills,
            // 1 return and 2 payments give "3 bills, 3 other entries".
            r.Rows.Add(new ReportRow(RowKind.Total, "Total (" + bills + " bills, " + (dt.Rows.Count - bills) + " other entries)", null, null, null,
                                     App.R2(tt), App.R2(tv), App.R2(td), App.R2(tc), Accounting.DrCr(opening)));
            // The discount sentence is added only when some bill in the period had a discount.
            r.FooterNote = "Closing balance " + Accounting.DrCr(opening) + " = party ledger balance on " + NepaliDate.ToBS(to) + " BS." +
                           (tdisc > 0 ? " Discount given on bills: Rs " + tdisc.ToString("#,##0.00") + "." : "");
            return r;
        }

        // ---------- Annex 13 ----------
        public static ReportData Annex13(DateTime from, DateTime to, double threshold, string fyText)
        {
            // The threshold is formatted without decimals in the title and info line, but the
            // comparison below uses the full value.
            ReportData r = new ReportData { Title = "Annex 13 - Parties above Rs " + threshold.ToString("#,##0"), FiscalYear = fyText, Landscape = true };
            r.InfoLines.Add(ReportData.Period(from, to) + "     Parties whose total sales or total purchase (excluding VAT) exceeds Rs " + threshold.ToString("#,##0"));
            r.Columns.Add(new ReportColumn("S.N.", 0.4f, ColKind.Text));
            r.Columns.Add(new ReportColumn("PAN", 0.95f, ColKind.Text));
            r.Columns.Add(new ReportColumn("Party Name", 2.3f, ColKind.Text));
            r.Columns.Add(new ReportColumn("Taxable Sales", 1.15f, ColKind.Number));
            r.Columns.Add(new ReportColumn("Exempt Sales", 1.05f, ColKind.Number));
            r.Columns.Add(new ReportColumn("Total Sales", 1.15f, ColKind.Number));
            r.Columns.Add(new ReportColumn("Taxable Purchase", 1.15f, ColKind.Number));
            r.Columns.Add(new ReportColumn("Exempt Purchase", 1.05f, ColKind.Number));
            r.Columns.Add(new ReportColumn("Total Purchase", 1.15f, ColKind.Number));

            // Each item's taxable value is split by vat_rate into taxable (rate above zero) and
            // exempt (rate zero). Return types are multiplied by -1 so the sums are net of
            // returns. Only parties of kind 'Normal' and uncancelled invoices dated in the period
            // are read, and COALESCE turns an empty category into zero.
            DataTable dt = App.Db.Query(
                @"SELECT p.id, p.pan, p.name,
                    COALESCE(SUM(CASE WHEN i.inv_type IN ('S','SR') AND it.vat_rate>0 THEN it.taxable * (CASE i.inv_type WHEN 'SR' THEN -1 ELSE 1 END) END),0) AS ts,
                    COALESCE(SUM(CASE WHEN i.inv_type IN ('S','SR') AND it.vat_rate=0 THEN it.taxable * (CASE i.inv_type WHEN 'SR' THEN -1 ELSE 1 END) END),0) AS es,
                    COALESCE(SUM(CASE WHEN i.inv_type IN ('P','PR') AND it.vat_rate>0 THEN it.taxable * (CASE i.inv_type WHEN 'PR' THEN -1 ELSE 1 END) END),0) AS tp,
                    COALESCE(SUM(CASE WHEN i.inv_type IN ('P','PR') AND it.vat_rate=0 THEN it.taxable * (CASE i.inv_type WHEN 'PR' THEN -1 ELSE 1 END) END),0) AS ep
                FROM parties p JOIN invoices i ON i.party_id=p.id JOIN invoice_items it ON it.invoice_id=i.id
                WHERE p.party_kind='Normal' AND i.cancelled=0 AND i.inv_date BETWEEN ? AND ?
                GROUP BY p.id ORDER BY p.name", from, to);

            int sn = 0, noPan = 0;
            // Holds the grand totals in the same order as the six amount columns: taxable, exempt
            // and total sales, then taxable, exempt and total purchase.
            double[] g = new double[6];
            foreach (DataRow dr in dt.Rows)
            {
                double ts = Convert.ToDouble(dr["ts"]), es = Convert.ToDouble(dr["es"]), tp = Convert.ToDouble(dr["tp"]), ep = Convert.ToDouble(dr["ep"]);
                // A party is listed only when total sales or total purchase is strictly above the
                // threshold. For example, with a threshold of 100,000, sales of exactly 100,000
                // and purchases of 40,000, the party is skipped.
                if (ts + es <= threshold && tp + ep <= threshold) continue;
                // Null and empty PANs both become "(no PAN)", and that marker is what noPan
                // counts.
                string pan = dr["pan"] is DBNull || (string)dr["pan"] == "" ? "(no PAN)" : (string)dr["pan"];
                if (pan == "(no PAN)") noPan++;
                double[] v = { ts, es, ts + es, tp, ep, tp + ep };
                for (int i = 0; i < 6; i++) g[i] += v[i];
                // The serial number advances only for listed parties, so it stays continuous after
                // skipped ones.
                r.Rows.Add(new ReportRow(RowKind.Normal, (++sn).ToString(), pan, dr["name"],
                    App.R2(ts), App.R2(es), App.R2(ts + es), App.R2(tp), App.R2(ep), App.R2(tp + ep)).WithTag(dr["id"]));
            }
            r.Rows.Add(new ReportRow(RowKind.Total, "Total (" + sn + " parties)", null, null,
                       App.R2(g[0]), App.R2(g[1]), App.R2(g[2]), App.R2(g[3]), App.R2(g[4]), App.R2(g[5])));
            r.FooterNote = "Amounts exclude VAT and are net of sales / purchase returns. Cash Sales and cancelled bills are excluded." +
                           (noPan > 0 ? " " + noPan + " listed part" + (noPan == 1 ? "y has" : "ies have") + " no PAN - please update before filing." : "");
            return r;
        }

        // ---------- Confirmation letter ----------
        public static ReportData ConfirmationLetter(long partyId, DateTime from, DateTime to, string fyText)
        {
            DataRow p = PartyService.Get(partyId);
            // Unlike Annex13, items are classed as taxable or exempt by vat_amount rather than
            // vat_rate. Purchase values include customs. Returns are negated, and an aggregate
            // without GROUP BY always gives exactly one row, so Rows[0] exists even with no
            // invoices.
            DataTable dt = App.Db.Query(
                @"SELECT
                    COALESCE(SUM(CASE WHEN i.inv_type IN ('S','SR') AND it.vat_amount>0 THEN it.taxable * (CASE i.inv_type WHEN 'SR' THEN -1 ELSE 1 END) END),0) AS ts,
                    COALESCE(SUM(CASE WHEN i.inv_type IN ('S','SR') AND it.vat_amount=0 THEN it.taxable * (CASE i.inv_type WHEN 'SR' THEN -1 ELSE 1 END) END),0) AS es,
                    COALESCE(SUM(CASE WHEN i.inv_type IN ('S','SR') THEN it.vat_amount * (CASE i.inv_type WHEN 'SR' THEN -1 ELSE 1 END) END),0) AS vs,
                    COALESCE(SUM(CASE WHEN i.inv_type IN ('P','PR') AND it.vat_amount>0 THEN (it.taxable + it.customs) * (CASE i.inv_type WHEN 'PR' THEN -1 ELSE 1 END) END),0) AS tp,
                    COALESCE(SUM(CASE WHEN i.inv_type IN ('P','PR') AND it.vat_amount=0 THEN (it.taxable + it.customs) * (CASE i.inv_type WHEN 'PR' THEN -1 ELSE 1 END) END),0) AS ep,
                    COALESCE(SUM(CASE WHEN i.inv_type IN ('P','PR') THEN it.vat_amount * (CASE i.inv_type WHEN 'PR' THEN -1 ELSE 1 END) END),0) AS vp
                FROM invoices i JOIN invoice_items it ON it.invoice_id=i.id WHERE i.party_id=? AND i.cancelled=0 AND i.inv_date BETWEEN ? AND ?", partyId, from, to);
            DataRow f = dt.Rows[0];
            // Every figure is rounded to two places on read, so the totals below add
            // already-rounded values.
            Func<string, double> G = c => App.R2(Convert.ToDouble(f[c]));

            long lid = Accounting.PartyLedger(App.Db, partyId);
            // The balance stays zero when the party ledger has no entry in BalancesAsOf for that
            // date.
            double balance = 0; double b; if (Accounting.BalancesAsOf(to).TryGetValue(lid, out b)) balance = b;

            ReportData r = new ReportData { Title = "Account Confirmation - " + p["name"], FiscalYear = fyText, FontSize = 11f };
            // RefNo joins the fiscal year text and the party id. The letter date is always today,
            // while the period and balance date come from the arguments.
            LetterInfo L = new LetterInfo
            {
                RefNo = "AC/" + fyText + "/" + partyId,
                DateBS = NepaliDate.ToBS(DateTime.Today),
                PartyName = (string)p["name"], PartyAddress = p["address"] as string, PartyPan = p["pan"] as string, FyName = fyText,
                PeriodText = NepaliDate.ToBS(from) + " to " + NepaliDate.ToBS(to) + " BS",
                BalanceDate = NepaliDate.ToBS(to) + " BS",
                BalanceText = Math.Abs(balance) < 0.005 ? "NIL (fully settled)" : "Rs " + Math.Abs(balance).ToString("#,##0.00") + (balance > 0 ? " Dr - receivable from you" : " Cr - payable to you")
            };
            // The sales block appears only when the net sales total including VAT is positive. A
            // party whose returns equal or exceed its sales in the period gets no sales block, and
            // the purchase block works the same way.
            if (G("ts") + G("es") + G("vs") > 0)
            {
                L.Figures.Add(new KeyValuePair<string, double>("Taxable sales to you (excluding VAT)", G("ts")));
                L.Figures.Add(new KeyValuePair<string, double>("Non-taxable (exempt) sales to you", G("es")));
                L.Figures.Add(new KeyValuePair<string, double>("VAT charged on sales (13%)", G("vs")));
                L.Figures.Add(new KeyValuePair<string, double>("Total sales including VAT", App.R2(G("ts") + G("es") + G("vs"))));
            }
            if (G("tp") + G("ep") + G("vp") > 0)
            {
                L.Figures.Add(new KeyValuePair<string, double>("Taxable purchases from you (excluding VAT)", G("tp")));
                L.Figures.Add(new KeyValuePair<string, double>("Non-taxable (exempt) purchases from you", G("ep")));
                L.Figures.Add(new KeyValuePair<string, double>("VAT on purchases (13%)", G("vp")));
                L.Figures.Add(new KeyValuePair<string, double>("Total purchases including VAT", App.R2(G("tp") + G("ep") + G("vp"))));
            }
            r.Letter = L;
            // r.Company is read from ReportData; nothing in this method sets it.
            r.Signatures.Add("For " + r.Company);
            return r;
        }

        // ---------- Trial balance ----------
        private sealed class YearCtx { public DateTime Base; public bool HasBase; public double OpeningStock, Prior, Diff; }

        private static YearCtx Context(DateTime start)
        {
            YearCtx c = new YearCtx();
            // CarryBase returns no value when there is no carry-forward point before this start;
            // Beginning is then used as the base.
            DateTime? b = Accounting.CarryBase(start);
            c.HasBase = b.HasValue; c.Base = b.HasValue ? b.Value : Accounting.Beginning;
            List<LedgerInfo> list = Accounting.Ledgers(true);
            double osBase;
            // With a carry base, the base stock is the STOCK_OB ledger's movement on the base date
            // itself. Without one, it is the stock valued at Beginning.
            if (c.HasBase)
            { long stk = Accounting.LedgerByKey(App.Db, "STOCK_OB"); double x; osBase = Accounting.Movement(c.Base, c.Base).TryGetValue(stk, out x) ? x : 0; }
            else osBase = Accounting.StockValue(Accounting.Beginning);
            // A start on or before Beginning reuses the base stock; any later start values stock
            // as of the previous day.
            c.OpeningStock = start <= Accounting.Beginning ? osBase : Accounting.StockValue(start.AddDays(-1));

            double fold = 0;
            // Income and expense movement between the base and the day before start is summed.
            // When start equals the base there is nothing to fold.
            if (start > c.Base)
            {
                Dictionary<long, double> mv = Accounting.Movement(c.Base, start.AddDays(-1)); double x;
                foreach (LedgerInfo li in list) if (!li.IsBS && mv.TryGetValue(li.Id, out x)) fold += x;
            }
            // Prior is the negated income-minus-expense net debit plus stock growth since the
            // base. For example, a fold of -20,000, opening stock of 15,000 and base stock of
            // 10,000 give 20,000 + 15,000 - 10,000 = 25,000 of prior profit.
            c.Prior = App.R2(-fold + c.OpeningStock - osBase);
            // Diff is worked out only without a carry base. It adds every ledger's opening net
            // debit to the base stock, so balanced openings give zero and any remainder shows up
            // as a separate line.
            if (!c.HasBase)
            {
                double tot = 0; foreach (LedgerInfo li in list) tot += li.OpeningNetDr;
                c.Diff = App.R2(tot + osBase);
            }
            return c;
        }

        /// <summary>
        /// Pairs a ledger with its net debit for the report date, rounded to two places.
        /// </summary>
        private sealed class Bal { public LedgerInfo L; public double NetDr; }

        /// <summary>
        /// A null fiscal year means the span runs from Beginning.
        /// </summary>
        private static List<Bal> Balances(FiscalYear fy, DateTime to)
        {
            DateTime start = fy == null ? Accounting.Beginning : fy.Start;
            Dictionary<long, double> bsAll = Accounting.BalancesAsOf(to);
            Dictionary<long, double> mv = Accounting.Movement(start, to);
            long stockOb = Accounting.LedgerByKey(App.Db, "STOCK_OB");
            List<Bal> list = new List<Bal>();
            foreach (LedgerInfo li in Accounting.Ledgers(true))
            {
                // The STOCK_OB ledger is left out because opening stock is reported separately
                // from YearCtx.
                if (li.Id == stockOb) continue;
                // Balance-sheet ledgers take their cumulative balance as of `to`. Income and
                // expense ledgers take only the movement from start to `to`, so earlier years
                // reach the reports through YearCtx.Prior instead.
                double v; double bal = li.IsBS ? (bsAll.TryGetValue(li.Id, out v) ? v : 0) : (mv.TryGetValue(li.Id, out v) ? v : 0);
                list.Add(new Bal { L = li, NetDr = App.R2(bal) });
            }
            return list;
        }

        public static ReportData TrialBalance(FiscalYear fy, DateTime to)
        {
            DateTime start = fy == null ? Accounting.Beginning : fy.Start;
            YearCtx c = Context(start);
            ReportData r = new ReportData { Title = "Trial Balance", FiscalYear = fy == null ? "" : fy.Name };
            r.InfoLines.Add("As on " + BS(to) + " BS (" + App.D(to) + ")     Income and expenses from " + BS(start) + " BS");
            r.Columns.Add(new ReportColumn("Particulars", 3.2f, ColKind.Text));
            r.Columns.Add(new ReportColumn("Debit", 1.2f, ColKind.Number));
            r.Columns.Add(new ReportColumn("Credit", 1.2f, ColKind.Number));
            double tdr = 0, tcr = 0;
            // Lines under half a paisa are dropped, and each kept line adds to either the debit or
            // the credit total. Group heading rows are built separately and never pass through
            // here, so they do not affect the totals.
            Action<string, double, object> Add = (name, netDr, tag) =>
            {
                if (Math.Abs(netDr) < 0.005) return;
                if (netDr > 0) tdr += netDr; else tcr -= netDr;
                r.Rows.Add(new ReportRow(RowKind.Normal, "    " + name, netDr > 0 ? (object)netDr : null, netDr < 0 ? (object)-netDr : null).WithTag(tag));
            };
            // Groups are ordered by the GroupSort of their first ledger, so all ledgers of a group
            // are expected to share the same GroupSort.
            foreach (var g in Balances(fy, to).Where(b => Math.Abs(b.NetDr) >= 0.005).GroupBy(b => b.L.GroupName).OrderBy(g => g.First().L.GroupSort))
            {
                double gt = g.Sum(b => b.NetDr);
                // The heading row shows the group's net balance in the Debit or Credit column,
                // without affecting the totals.
                r.Rows.Add(new ReportRow(RowKind.Heading, g.Key, gt > 0 ? (object)App.R2(gt) : null, gt < 0 ? (object)App.R2(-gt) : null));
                foreach (Bal b in g.OrderBy(b => b.L.Name)) Add(b.L.Name, b.NetDr, b.L.Id);
            }
            // This block is added only when at least one of opening stock, prior profit or opening
            // difference is non-zero.
            if (Math.Abs(c.OpeningStock) >= 0.005 || Math.Abs(c.Prior) >= 0.005 || Math.Abs(c.Diff) >= 0.005)
            {
                r.Rows.Add(new ReportRow(RowKind.Heading, "Other balances"));
                Add("Opening Stock", c.OpeningStock, null);
                // Prior and Diff are negated so that positive prior profit and a positive opening
                // net debit appear as credits, which offsets the debit side and lets the totals
                // agree.
                Add(c.HasBase ? "Profit & Loss A/c (since last year-end closing)" : "Profit & Loss A/c (previous years)", -c.Prior, null);
                Add("Difference in opening balances", -c.Diff, null);
            }
            r.Rows.Add(new ReportRow(RowKind.Total, "Total", App.R2(tdr), App.R2(tcr)));
            // A difference of a paisa or more replaces the closing-stock note with a warning, so
            // the two footer texts never appear together.
            if (Math.Abs(tdr - tcr) >= 0.01) r.FooterNote = "WARNING: debit and credit totals differ by " + Math.Abs(tdr - tcr).ToString("#,##0.00");
            else r.FooterNote = "Closing stock (not part of the trial balance under the periodic method): Rs " + Accounting.StockValue(to).ToString("#,##0.00");
            return r;
        }

        // ---------- Profit & Loss ----------
        public class PLResult
        {
            public double Sales, OpeningStock, Purchases, DirectExp, DirectInc, ClosingStock;
            public double GrossProfit, IndInc, IndExp, NetProfit;
        }

        /// <summary>
        /// When r is null, only the figures are computed and no rows are added; BalanceSheet relies
        /// on this.
        /// </summary>
        public static PLResult ComputePL(DateTime from, DateTime to, ReportData r)
        {
            Dictionary<long, double> mv = Accounting.Movement(from, to);
            PLResult res = new PLResult();
            Dictionary<string, List<KeyValuePair<string, double>>> lines = new Dictionary<string, List<KeyValuePair<string, double>>>();
            double v;
            foreach (LedgerInfo li in Accounting.Ledgers(true))
            {
                // Only income and expense ledgers with movement of at least half a paisa in the
                // period are listed.
                if (li.IsBS || !mv.TryGetValue(li.Id, out v) || Math.Abs(v) < 0.005) continue;
                // The key joins the ledger's Report and Nature, giving keys such as
                // "Trading|Expense" or "PL|Income" that the L lookup below reads.
                string key = li.Report + "|" + li.Nature;
                if (!lines.ContainsKey(key)) lines[key] = new List<KeyValuePair<string, double>>();
                // Income movement is a net credit, so it is negated to make income positive. A
                // sales ledger with net debit movement, such as returns, stays negative.
                double amt = li.Nature == "Income" ? -v : v;
                lines[key].Add(new KeyValuePair<string, double>(li.Name, App.R2(amt)));
            }
            // Missing keys return an empty list, so a category with no ledgers sums to zero.
            Func<string, List<KeyValuePair<string, double>>> L = k => lines.ContainsKey(k) ? lines[k] : new List<KeyValuePair<string, double>>();

            // Opening stock is valued on the day before the period, or at Beginning when the
            // period starts on or before it.
            DateTime obDate = from <= Accounting.Beginning ? Accounting.Beginning : from.AddDays(-1);
            res.OpeningStock = Accounting.StockValue(obDate);
            res.ClosingStock = Accounting.StockValue(to);
            var tExp = L("Trading|Expense"); var tInc = L("Trading|Income"); var pInc = L("PL|Income"); var pExp = L("PL|Expense");
            var trExp = new List<KeyValuePair<string, double>>(); var purch = new List<KeyValuePair<string, double>>();
            // ToDictionary needs ledger names to be unique; a duplicate name makes it throw.
            // Trading lines are then split by group key into purchases (PURCHG) and other direct
            // expenses, and into sales (SALESG) and other direct incomes.
            var groupKeyByName = Accounting.Ledgers(true).ToDictionary(x => x.Name, x => x.GroupKey);
            foreach (var kv in tExp)
            {
                string gk; groupKeyByName.TryGetValue(kv.Key, out gk);
                if (gk == "PURCHG") purch.Add(kv); else trExp.Add(kv);
            }
            var saleGross = new List<KeyValuePair<string, double>>(); var trInc = new List<KeyValuePair<string, double>>();
            foreach (var kv in tInc)
            { string gk; groupKeyByName.TryGetValue(kv.Key, out gk); if (gk == "SALESG") saleGross.Add(kv); else trInc.Add(kv); }
            res.Sales = saleGross.Sum(x => x.Value);
            res.Purchases = purch.Sum(x => x.Value);
            res.DirectExp = trExp.Sum(x => x.Value);
            res.DirectInc = trInc.Sum(x => x.Value);
            res.IndInc = pInc.Sum(x => x.Value);
            res.IndExp = pExp.Sum(x => x.Value);
            // For example, opening stock 10,000 + purchases 50,000 + direct expenses 2,000 -
            // closing stock 12,000 gives 50,000. With sales of 70,000 and no direct income, gross
            // profit is 20,000, and adding 1,000 indirect income and taking off 6,000 indirect
            // expenses gives a net profit of 15,000.
            double cogs = res.OpeningStock + res.Purchases + res.DirectExp - res.ClosingStock;
            res.GrossProfit = App.R2(res.Sales + res.DirectInc - cogs);
            res.NetProfit = App.R2(res.GrossProfit + res.IndInc - res.IndExp);

            if (r != null)
            {
                // Item amounts go in the first amount column, and subtotals and results in the
                // second.
                Action<string, object, object, RowKind> A = (n, a, b2, k) => r.Rows.Add(new ReportRow(k, n, a, b2));
                A("Revenue from Sales", null, null, RowKind.Heading);
                // A negative sales line, such as a returns ledger, is labelled "Less:" and keeps
                // its negative amount.
                foreach (var kv in saleGross) A(kv.Value < 0 ? "    Less: " + kv.Key : "    " + kv.Key, kv.Value, null, RowKind.Normal);
                A("Net Sales", null, App.R2(res.Sales), RowKind.Subtotal);
                A("Less: Cost of Goods Sold", null, null, RowKind.Heading);
                A("    Opening Stock", res.OpeningStock, null, RowKind.Normal);
                foreach (var kv in purch) A((kv.Value < 0 ? "    Less: " : "    Add: ") + kv.Key, kv.Value, null, RowKind.Normal);
                foreach (var kv in trExp) A("    Add: " + kv.Key, kv.Value, null, RowKind.Normal);
                // Closing stock is shown negative because it reduces cost of goods sold.
                A("    Less: Closing Stock", -res.ClosingStock, null, RowKind.Normal);
                A("Cost of Goods Sold", null, App.R2(cogs), RowKind.Subtotal);
                // The direct income section appears only when such ledgers have movement. The
                // indirect sections are always shown, even when empty.
                if (trInc.Count > 0)
                {
                    A("Add: Direct Incomes", null, null, RowKind.Heading);
                    foreach (var kv in trInc) A("    " + kv.Key, kv.Value, null, RowKind.Normal);
                }
                A(res.GrossProfit >= 0 ? "GROSS PROFIT" : "GROSS LOSS", null, res.GrossProfit, RowKind.Total);
                A("Add: Indirect Incomes", null, null, RowKind.Heading);
                foreach (var kv in pInc) A("    " + kv.Key, kv.Value, null, RowKind.Normal);
                A("Total Indirect Incomes", null, App.R2(res.IndInc), RowKind.Subtotal);
                A("Less: Indirect Expenses", null, null, RowKind.Heading);
                foreach (var kv in pExp) A("    " + kv.Key, kv.Value, null, RowKind.Normal);
                A("Total Indirect Expenses", null, App.R2(res.IndExp), RowKind.Subtotal);
                A(res.NetProfit >= 0 ? "NET PROFIT FOR THE PERIOD" : "NET LOSS FOR THE PERIOD", null, res.NetProfit, RowKind.Total);
            }
            return res;
        }

        public static ReportData ProfitLoss(DateTime from, DateTime to, string fyText)
        {
            ReportData r = new ReportData { Title = "Profit & Loss Account", FiscalYear = fyText };
            r.InfoLines.Add(ReportData.Period(from, to));
            r.Columns.Add(new ReportColumn("Particulars", 3.4f, ColKind.Text));
            r.Columns.Add(new ReportColumn("Amount (Rs)", 1.2f, ColKind.Number));
            r.Columns.Add(new ReportColumn("Amount (Rs)", 1.2f, ColKind.Number));
            // ComputePL fills the rows; the PLResult it returns is not used here.
            ComputePL(from, to, r);
            r.FooterNote = "Closing stock is valued at weighted average purchase cost (excluding VAT) - periodic inventory method.";
            return r;
        }

        // ---------- Balance sheet ----------
        public static ReportData BalanceSheet(FiscalYear fy, DateTime to)
        {
            DateTime start = fy == null ? Accounting.Beginning : fy.Start;
            ReportData r = new ReportData { Title = "Balance Sheet", FiscalYear = fy == null ? "" : fy.Name };
            r.InfoLines.Add("As on " + BS(to) + " BS (" + App.D(to) + ")");
            r.Columns.Add(new ReportColumn("Particulars", 3.4f, ColKind.Text));
            r.Columns.Add(new ReportColumn("Amount (Rs)", 1.2f, ColKind.Number));
            r.Columns.Add(new ReportColumn("Amount (Rs)", 1.2f, ColKind.Number));

            // Balances also returns income and expense ledgers, so only balance-sheet ledgers with
            // a balance of at least half a paisa are kept.
            List<Bal> bsLines = Balances(fy, to).Where(b => b.L.IsBS && Math.Abs(b.NetDr) >= 0.005).ToList();
            YearCtx ctx = Context(start);
            // Prior profit since the base, current profit from start to `to`, and the opening
            // difference together make up the retained earnings. Without them, capital and assets
            // would not agree.
            double priorPL = ctx.Prior;
            double net = ComputePL(start, to, null).NetProfit;
            double open = ctx.Diff;
            double stock = Accounting.StockValue(to);

            Dictionary<string, double> cap = new Dictionary<string, double>(), ast = new Dictionary<string, double>();
            List<string> capOrder = new List<string>(), astOrder = new List<string>();
            // Put adds to the amount under a label and records the label in order when it first
            // appears, so rows print in first-seen GroupSort order with one row per group.
            Action<Dictionary<string, double>, List<string>, string, double> Put = (d, order, key, val) =>
            { if (!d.ContainsKey(key)) { d[key] = 0; order.Add(key); } d[key] += val; };
            foreach (Bal b in bsLines.OrderBy(x => x.L.GroupSort))
            {
                // Any nature other than "Asset" goes on the capital side, where signed is the net
                // credit.
                bool capSide = b.L.Nature != "Asset";
                double signed = capSide ? -b.NetDr : b.NetDr;
                string label = b.L.GroupName;
                // A balance on the wrong side moves to the other side with a note. For example, an
                // asset group with a net debit of -3,000 appears under capital and liabilities as
                // "<group> (credit balance)" for 3,000.
                if (signed >= 0) Put(capSide ? cap : ast, capSide ? capOrder : astOrder, label, signed);
                else Put(capSide ? ast : cap, capSide ? astOrder : capOrder, label + (capSide ? " (debit balance)" : " (credit balance)"), -signed);
            }

            r.Rows.Add(new ReportRow(RowKind.Heading, "CAPITAL AND LIABILITIES"));
            double capTotal = 0;
            foreach (string k in capOrder) { r.Rows.Add(new ReportRow(RowKind.Normal, "    " + k, App.R2(cap[k]), null)); capTotal += cap[k]; }
            // Prior profit is shown only when it is non-zero. The current-period profit row is
            // always shown, even at zero.
            if (Math.Abs(priorPL) >= 0.005) { r.Rows.Add(new ReportRow(RowKind.Normal, ctx.HasBase ? "    Profit & Loss A/c - since last closing" : "    Profit & Loss A/c - previous years", priorPL, null)); capTotal += priorPL; }
            r.Rows.Add(new ReportRow(RowKind.Normal, "    Profit & Loss A/c - current period", net, null)); capTotal += net;
            if (Math.Abs(open) >= 0.005) { r.Rows.Add(new ReportRow(RowKind.Normal, "    Difference in opening balances", open, null)); capTotal += open; }
            r.Rows.Add(new ReportRow(RowKind.Total, "Total Capital and Liabilities", null, App.R2(capTotal)));

            r.Rows.Add(new ReportRow(RowKind.Heading, "ASSETS"));
            double astTotal = 0;
            // Closing stock always heads the asset list, since no stock ledger appears among the
            // balance-sheet lines.
            r.Rows.Add(new ReportRow(RowKind.Normal, "    Closing Stock (Stock-in-Hand)", stock, null)); astTotal += stock;
            foreach (string k in astOrder) { r.Rows.Add(new ReportRow(RowKind.Normal, "    " + k, App.R2(ast[k]), null)); astTotal += ast[k]; }
            r.Rows.Add(new ReportRow(RowKind.Total, "Total Assets", null, App.R2(astTotal)));

            // A difference of a paisa or more shows a warning in place of the tally note.
            if (Math.Abs(astTotal - capTotal) >= 0.01) r.FooterNote = "WARNING: Balance sheet does not tally. Difference: " + Math.Abs(astTotal - capTotal).ToString("#,##0.00");
            else r.FooterNote = "Balance sheet tallies. Stock valued at weighted average cost (periodic method).";
            return r;
        }

        // ---------- Single voucher document ----------
        public static ReportData VoucherDoc(Voucher v)
        {
            // Voucher lines are printed as stored, in v.Lines order. The fiscal year name is blank
            // when the voucher's year is not found.
            FiscalYear fy = FiscalYearService.Get(v.FyId);
            ReportData r = new ReportData { Title = Voucher.TypeName(v.Type).ToUpper() + " VOUCHER", FiscalYear = fy == null ? "" : fy.Name, FontSize = 10.5f };
            r.InfoLines.Add("Voucher No: " + v.No + "        Miti: " + BS(v.Date) + " BS (" + App.D(v.Date) + ")");
            r.Columns.Add(new ReportColumn("S.N.", 0.4f, ColKind.Text));
            r.Columns.Add(new ReportColumn("Ledger / Particulars", 3f, ColKind.Text));
            r.Columns.Add(new ReportColumn("Debit", 1.1f, ColKind.Number));
            r.Columns.Add(new ReportColumn("Credit", 1.1f, ColKind.Number));
            int sn = 1;
            // Each line fills only the side that is above zero, and its narration is added in
            // brackets when present.
            foreach (VoucherLine ln in v.Lines)
                r.Rows.Add(new ReportRow(RowKind.Normal, (sn++).ToString(),
                    ln.LedgerName + (string.IsNullOrEmpty(ln.Narration) ? "" : "  (" + ln.Narration + ")"),
                    ln.Dr > 0 ? (object)ln.Dr : null, ln.Cr > 0 ? (object)ln.Cr : null));
            // The row has one cell fewer than the four columns' natural layout suggests. "Total"
            // lands in the S.N. column, the Ledger column is left empty, and the voucher totals
            // fill Debit and Credit.
            r.Rows.Add(new ReportRow(RowKind.Total, "Total", null, v.TotalDr, v.TotalCr));
            // The amount in words uses the debit total only; a null narration prints as empty.
            r.FooterNote = "Narration: " + (v.Narration ?? "") + "\nIn words: " + ReportBuilder.AmountInWords(v.TotalDr);
            r.Signatures.Add("Prepared by"); r.Signatures.Add("Checked by"); r.Signatures.Add("Approved by");
            return r;
        }
    }
}

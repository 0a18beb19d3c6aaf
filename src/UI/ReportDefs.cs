/*
 * Builds every report page as a ReportView. Each page gets a title, a help line and ReportFilters flags that
 * choose its filter controls. It also gets a function that turns the view's current filter values
 * into report data. Some pages add a double-click handler, which reads the clicked row's Tag as a
 * numeric id, and named extra buttons. Unset filters become null captions, so only active filters
 * are described on the report. Jumps to other pages go through MainForm.Instance and do nothing
 * when it is null.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Windows.Forms;
using Zenretra.Core;
using Zenretra.Reports;

namespace Zenretra.UI
{
    // Report definitions: each constructs a configured ReportView page.
    public static class ReportDefs
    {
        /// <summary>
        /// A PartyId of 0 is treated as no party chosen and gives null, so no party caption is
        /// passed; otherwise, for example, "Party: " plus the chosen name.
        /// </summary>
        static string PartyFilter(ReportView v) { return v.PartyId == 0 ? null : "Party: " + v.PartyName; }

        // ---------------- Books ----------------

        public static ReportView SalesBook()
        {
            // "S" goes both to the service query and to the builder, so the two must agree. A
            // PartyId of 0 becomes a null long?, giving no party filter, while 12 stays 12. An
            // empty search gives no caption. Row Tags hold invoice ids.
            return new ReportView("Sales Register (Bikri Khata)",
                "Sales register in the IRD VAT format, with monthly totals. Double-click a bill to open it.",
                ReportFilters.Range | ReportFilters.Customer | ReportFilters.Search,
                v => ReportBuilder.Register("S", InvoiceService.Register("S", null, v.From, v.To, v.PartyId == 0 ? (long?)null : v.PartyId, v.Search),
                    v.FyName, ReportData.Period(v.From, v.To), PartyFilter(v), v.Search == "" ? null : "Bill no. contains: " + v.Search),
                (v, r) => ReportView.OpenInvoice(v, Convert.ToInt64(r.Tag)));
        }

        public static ReportView PurchaseBook()
        {
            // Mirrors the sales register with "P" and a supplier picker; changes to one usually
            // belong in both.
            return new ReportView("Purchase Register (Kharid Khata)",
                "Purchase register in the IRD VAT format, with monthly totals. Double-click a bill to open it.",
                ReportFilters.Range | ReportFilters.Supplier | ReportFilters.Search,
                v => ReportBuilder.Register("P", InvoiceService.Register("P", null, v.From, v.To, v.PartyId == 0 ? (long?)null : v.PartyId, v.Search),
                    v.FyName, ReportData.Period(v.From, v.To), PartyFilter(v), v.Search == "" ? null : "Bill no. contains: " + v.Search),
                (v, r) => ReportView.OpenInvoice(v, Convert.ToInt64(r.Tag)));
        }

        public static ReportView PartyStatement()
        {
            // ReportFilters.PartyRequired makes this page depend on a chosen party, so PartyId is passed
            // through unchecked here. Row Tags are voucher ids.
            return new ReportView("Party Statement",
                "All bills, receipts, payments and journals of one party with running balance (matches the party ledger).",
                ReportFilters.Range | ReportFilters.AnyParty | ReportFilters.PartyRequired,
                v => AccountReports.PartyStatement(v.PartyId, v.From, v.To, v.FyName),
                (v, r) => ReportView.OpenVoucher(v, Convert.ToInt64(r.Tag)));
        }

        public static ReportView Ledger()
        {
            // Uses LedgerId rather than PartyId, and double-click opens the voucher whose id is in
            // the row Tag.
            return new ReportView("Ledger",
                "All transactions of a ledger with running balance. Double-click a line to open its voucher or bill.",
                ReportFilters.Range | ReportFilters.Ledger,
                v => AccountReports.Ledger(v.LedgerId, v.From, v.To, v.FyName),
                (v, r) => ReportView.OpenVoucher(v, Convert.ToInt64(r.Tag)));
        }

        // ---------------- Stock ----------------

        public static ReportView Stock()
        {
            return new ReportView("Stock Summary",
                "Opening + Purchased - Sold = Closing, valued at weighted average purchase cost (excluding VAT).",
                ReportFilters.Range | ReportFilters.Category | ReportFilters.Search,
                v =>
                {
                    // From and To bound the period, so opening, purchased, sold and closing are
                    // worked out over that range.
                    DataTable dt = StockService.Report(v.From, v.To, v.Category, v.Search, false);
                    // The category "All" means no category filter and so gives a null caption.
                    return ReportBuilder.Stock(dt, v.FyName, ReportData.Period(v.From, v.To),
                        v.Category == "All" ? null : "Category: " + v.Category, v.Search == "" ? null : "Product filter: " + v.Search);
                });
        }

        public static ReportView Annex13()
        {
            // The Threshold filter value is passed straight to the query. Row Tags hold party ids,
            // which both the double-click and the letter buttons rely on.
            return new ReportView("Annex 13",
                "Parties whose sales or purchase (excluding VAT) in the period exceed the limit (default Rs 1,00,000). Select a party and click 'Confirmation Letter'.",
                ReportFilters.Range | ReportFilters.Threshold,
                v => AccountReports.Annex13(v.From, v.To, v.Threshold, v.FyName),
                (v, r) => { var m = MainForm.Instance; if (m != null) m.OpenPartyStatement(Convert.ToInt64(r.Tag)); },
                new KeyValuePair<string, Action<ReportView>>("Confirmation Letter",
                    v =>
                    {
                        // A BizException stops the action before any letter is built when no row
                        // is selected.
                        if (v.SelectedTag == null) throw new BizException("Select a party row first.");
                        long id = Convert.ToInt64(v.SelectedTag);
                        // A one-item list lets the same letters routine serve both the single and
                        // the bulk button.
                        Ui.Letters(v, new List<ReportData> { AccountReports.ConfirmationLetter(id, v.From, v.To, v.FyName) });
                    }),
                new KeyValuePair<string, Action<ReportView>>("Letters for All (PDF)",
                    v =>
                    {
                        List<object> tags = v.AllTags();
                        // An empty report raises an error instead of producing an empty letter
                        // batch.
                        if (tags.Count == 0) throw new BizException("No parties in the report.");
                        List<ReportData> list = new List<ReportData>();
                        // Every letter uses the view's same From, To and year name, so all
                        // confirmations cover one period.
                        foreach (object t in tags) list.Add(AccountReports.ConfirmationLetter(Convert.ToInt64(t), v.From, v.To, v.FyName));
                        Ui.Letters(v, list);
                    }));
        }

        public static ReportView ProductMovement()
        {
            // Needs a chosen product. Row Tags are invoice ids, so double-click opens the bill
            // behind a movement line.
            return new ReportView("Product Ledger",
                "Product ledger: opening, every purchase and sale of one product with running balance and value. Double-click a line to open the bill.",
                ReportFilters.Range | ReportFilters.Product,
                v => ReportBuilder.ProductMovement(v.ProductId, v.From, v.To, v.FyName),
                (v, r) => ReportView.OpenInvoice(v, Convert.ToInt64(r.Tag)));
        }

        public static ReportView LowStock()
        {
            return new ReportView("Low Stock",
                "Products at or below their minimum stock level - the re-order list. Double-click a product to see its Product Ledger.",
                ReportFilters.AsOn | ReportFilters.Category | ReportFilters.Search,
                v =>
                {
                    // A null From with only To gives stock as on that date, which the low-stock
                    // builder compares with each minimum level. Double-click opens the product
                    // ledger for the product id in the row Tag.
                    DataTable dt = StockService.Report(null, v.To, v.Category, v.Search, false);
                    return ReportBuilder.LowStock(dt, v.To, v.FyName);
                },
                (v, r) => { var m = MainForm.Instance; if (m != null) m.OpenProductLedger(Convert.ToInt64(r.Tag)); });
        }

        public static ReportView ExpiryReport()
        {
            // Uses only the As-On date; no category, search or year name is passed.
            return new ReportView("Expiry Report",
                "Batches with an expiry date that still have stock, nearest expiry first.",
                ReportFilters.AsOn,
                v => ReportBuilder.Expiry(v.To));
        }

        public static ReportView BatchStock()
        {
            // Has no date flags, so the batch list ignores From and To entirely.
            return new ReportView("Batch-wise Stock",
                "Stock of each purchase batch with its landed cost and selling price.",
                ReportFilters.Category | ReportFilters.Search,
                v => ReportBuilder.BatchStock(v.Category, v.Search, true, v.FyName));
        }

        // ---------------- Accounting ----------------

        public static ReportView TrialBalance()
        {
            // Takes the year object Fy rather than FyName, plus the As-On date. Row Tags are
            // ledger ids for the drill-down.
            return new ReportView("Trial Balance",
                "Closing balances of all ledgers. Double-click a ledger to see its details.",
                ReportFilters.AsOn,
                v => AccountReports.TrialBalance(v.Fy, v.To),
                (v, r) => { var m = MainForm.Instance; if (m != null) m.OpenLedger(Convert.ToInt64(r.Tag)); });
        }

        public static ReportView ProfitLoss()
        {
            // Uses the full From–To range, since trading and profit are period figures.
            return new ReportView("Profit & Loss Account",
                "Trading and profit & loss for the period (periodic stock method).",
                ReportFilters.Range,
                v => AccountReports.ProfitLoss(v.From, v.To, v.FyName));
        }

        public static ReportView BalanceSheet()
        {
            // A point-in-time statement, so it takes only Fy and the As-On date.
            return new ReportView("Balance Sheet",
                "Financial position as on the selected date.",
                ReportFilters.AsOn,
                v => AccountReports.BalanceSheet(v.Fy, v.To));
        }
    }
}
